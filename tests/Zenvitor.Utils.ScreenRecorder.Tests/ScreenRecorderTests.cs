using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;
using Zenvitor.Utils.ScreenRecorder.Controls;
using Zenvitor.Utils.ScreenRecorder.Recording.Edit;
using Zenvitor.Utils.ScreenshotLight;

namespace Zenvitor.Utils.ScreenRecorder.Tests
{
    /// <summary>The move handle, driven with mouse events as the user drags it.</summary>
    class DrivenMovingForm : RecRegionMovingForm
    {
        public void Press(int x, int y) { OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, x, y, 0)); }
        public void MoveTo(int x, int y) { OnMouseMove(new MouseEventArgs(MouseButtons.None, 0, x, y, 0)); }
        public void Release(int x, int y) { OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, x, y, 0)); }
    }

    public class ScreenRecorderTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "screenrec-" + Guid.NewGuid().ToString("N"));

        public ScreenRecorderTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        private static void Pump()
        {
            for (int i = 0; i < 20; i++) { Application.DoEvents(); Thread.Sleep(20); }
        }

        [Fact]
        public void RegionMovingForm_DragMovesRegion_InsideTheScreens()
        {
            using (var form = new DrivenMovingForm { Location = new Point(100, 100) })
            {
                form.Show();
                Pump();
                int moves = 0;
                form.MouseDownMoving += (s, e) => moves++;
                var region = new Rectangle(200, 200, 300, 200);

                form.MoveTo(5, 5);
                Assert.Equal(0, moves);
                form.Press(5, 5);
                form.MoveTo(25, 15);
                Assert.Equal(1, moves);
                Assert.Equal(new Rectangle(220, 210, 300, 200), form.CalculateNewRegion(region));

                // Dragged past the top left corner of the screens, the region stops at it.
                form.MoveTo(-400, -400);
                Rectangle screens = ScreenProcessor.GetAllScreenBounds();
                Assert.Equal(new Rectangle(screens.Location, region.Size), form.CalculateNewRegion(region));

                form.Release(-400, -400);
                form.MoveTo(0, 0);
                Assert.Equal(2, moves);
            }
        }

        [Fact]
        public void SelectScreenRegion_ReturnsTheRegionDraggedOnTheFrozenScreen()
        {
            // Once the frozen screen is up, the user drags a region with the mouse (xdotool) and
            // presses Enter; a screen still up after ten seconds is closed.
            int ticks = 0;
            using (var timer = new System.Windows.Forms.Timer { Interval = 500 })
            {
                timer.Tick += (s, e) =>
                {
                    var form = Application.OpenForms.OfType<CaptureForm>().FirstOrDefault(f => f.Visible);
                    if (form != null && ticks++ == 0)
                        Process.Start(new ProcessStartInfo("xdotool", "mousemove 100 120 mousedown 1 sleep 0.2 mousemove 200 200 sleep 0.2 mousemove 420 350 sleep 0.2 mouseup 1 sleep 0.5 key Return") { UseShellExecute = false });
                    else if (ticks > 20)
                        form?.Close();
                };
                timer.Start();
                Assert.Equal(new Rectangle(100, 120, 320, 230), CaptureRegionProcessor.SelectScreenRegion(null));
            }
        }

        [Fact]
        public void TextInputForm_ReturnsTypedText_AndGrowsWithIt()
        {
            using (var form = new RecTextInputForm())
            {
                form.Show();
                Pump();
                var box = form.Controls.OfType<AutoSizeTextBox>().Single();
                int width = form.Width;

                box.Text = "Recording starts in a moment";
                Pump();

                Assert.Equal("Recording starts in a moment", form.InputedText);
                Assert.True(form.Width > width);
                Assert.Equal(box.Width + 2 * form.TextPadding, form.Width);
            }
        }

        [Fact]
        public void EditElements_DrawOnCapturedFrame_ColourChangeUndoAndRedo()
        {
            using (var back = new Form { BackColor = Color.White, FormBorderStyle = FormBorderStyle.None, StartPosition = FormStartPosition.Manual, Bounds = new Rectangle(40, 40, 200, 120), TopMost = true })
            using (var edit = new RecEditForm())
            {
                back.Show();
                Pump();
                using (var frame = (Bitmap)Screenshot.CaptureRectangle(back.Bounds))
                {
                    Assert.Equal(Color.White.ToArgb(), frame.GetPixel(100, 30).ToArgb());

                    // As RecEditForm draws a new element: placed at the press, sized by the drag.
                    var rect = new RectangleElement { Parent = edit, Location = new Point(150, 90) };
                    rect.Size = new Size(-130, -70);
                    var brush = new BrushElement { Parent = edit };
                    brush.HandleDrawingMouseDown(new Point(40, 50));
                    brush.HandleDrawingMouseMove(new Point(80, 50));
                    brush.HandleDrawingMouseMove(new Point(120, 50));
                    brush.HandleDrawingMouseUp(new Point(120, 50));
                    var elements = new ElementsList { rect, brush };
                    using (var g = Graphics.FromImage(frame)) elements.Draw(g);

                    Assert.Equal(Color.Red.ToArgb(), frame.GetPixel(20, 50).ToArgb());
                    Assert.Equal(Color.Red.ToArgb(), frame.GetPixel(80, 50).ToArgb());
                    Assert.Equal(Color.White.ToArgb(), frame.GetPixel(80, 70).ToArgb());
                    Assert.Same(rect, elements.ClickableElementAt(20, 60));
                    Assert.Null(elements.ClickableElementAt(100, 70));

                    // A colour picked while the element is selected applies to it, with undo.
                    rect.Selected = true;
                    EditConfig.LineColor = Color.Blue;
                    rect.Selected = false;
                    EditConfig.LineColor = Color.Red;
                    Assert.Equal(Color.Blue, rect.GetFieldValue("LineColor"));
                    Assert.Equal(Color.Red, brush.GetFieldValue("LineColor"));
                    Assert.True(edit.CanUndo);
                    edit.Undo();
                    Assert.Equal(Color.Red, rect.GetFieldValue("LineColor"));
                    edit.Redo();
                    using (var g = Graphics.FromImage(frame)) elements.Draw(g);
                    Assert.Equal(Color.Blue.ToArgb(), frame.GetPixel(20, 50).ToArgb());
                }
            }
        }

        [Fact]
        public void BrushStroke_ReleasedWhereTheLastMoveEnded_TakesTheStrokesBounds()
        {
            var brush = new BrushElement();
            brush.HandleDrawingMouseDown(new Point(40, 50));
            brush.HandleDrawingMouseMove(new Point(80, 50));
            brush.HandleDrawingMouseMove(new Point(120, 50));
            brush.HandleDrawingMouseUp(new Point(120, 50));
            Assert.Equal(new Rectangle(40, 50, 80, 0), brush.Bounds);
        }

        [Fact]
        public void FileNames_FollowTheRules()
        {
            Assert.Equal("abc.mp4", FileNameProcessor.RemoveErrorChars("a/b\\c:*?\"<>|,.mp4"));
            int first = int.Parse(FileNameProcessor.GenerateFileName(FileNameRule.Number));
            FileNameProcessor.Pattern = "rec_%Y-%M-%D_%c_%c%";
            FileNameProcessor.Pattern = "";
            string name = FileNameProcessor.GenerateFileName(FileNameRule.Pattern);
            string today = DateTime.Now.ToString("yyyy-MM-dd");
            Assert.Equal(string.Format("rec_{0}_{1}_{1}%", today, first + 1), name);
            Assert.Matches(@"^screenshot_\d{8}_\d{6}$", FileNameProcessor.GenerateFileName(FileNameRule.Simple));
        }

        [Fact]
        public void FileManager_RemovesFilesAndFolders_AndOpensUrlsWithTheDefaultBrowser()
        {
            string file = Path.Combine(dir, "a.mp4"), folder = Path.Combine(dir, "shots");
            File.WriteAllText(file, "x");
            Directory.CreateDirectory(Path.Combine(folder, "sub"));
            FileManager.RemoveFileToRecycleBin(file);
            FileManager.RemoveFileToRecycleBin(folder);
            FileManager.RemoveFileToRecycleBin(Path.Combine(dir, "missing.mp4"));
            Assert.False(File.Exists(file));
            Assert.False(Directory.Exists(folder));

            // The default browser is the http handler's command; the url goes in place of "%1",
            // quoted once.
            const string key = @"Software\Microsoft\Windows\Shell\Associations\UrlAssociations\http";
            string opened = Path.Combine(dir, "opened page");
            using (var http = Registry.CurrentUser.CreateSubKey(key))
            {
                http.SetValue(null, "\"/usr/bin/touch\" \"%1\"");
            }
            try
            {
                FileManager.OpenWebUrl("\"" + opened + "\"");
                var watch = Stopwatch.StartNew();
                while (!File.Exists(opened) && watch.ElapsedMilliseconds < 5000) Thread.Sleep(50);
                Assert.True(File.Exists(opened));
            }
            finally
            {
                Registry.CurrentUser.DeleteSubKeyTree(key);
            }
        }
    }
}
