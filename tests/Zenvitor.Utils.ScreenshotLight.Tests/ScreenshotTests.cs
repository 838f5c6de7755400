using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Xunit;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.ScreenshotLight;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight.Tests
{
    /// <summary>A capture surface the test drives with mouse events, as the user does.</summary>
    class DrivenSurface : CaptureSurface
    {
        public DrivenSurface(Image image) : base(image) { }

        public void Drag(int x1, int y1, int x2, int y2)
        {
            OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0));
            OnMouseMove(new MouseEventArgs(MouseButtons.Left, 0, (x1 + x2) / 2, (y1 + y2) / 2, 0));
            OnMouseMove(new MouseEventArgs(MouseButtons.Left, 0, x2, y2, 0));
            OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, x2, y2, 0));
        }
    }

    /// <summary>A host's region setting window (005 hands in its own) with the ratio locked.</summary>
    class LockedSettingWindow : ISelectRegionSettingWindow
    {
        public Rectangle SelectedRegion { get; set; }
        public bool IsLockedRatio { get { return true; } }
        public bool EvenValueOnly { get; set; }
        public void Close() { }
        public void Show() { Visible = true; }
        public Form OwnerForm { get; set; }
        public bool Visible { get; set; }
        public int WindowWidth { get { return 200; } }
        public int WindowHeight { get { return 100; } }
        public Point WindowLocation { get; set; }
        public event Action SelectedRegionChanged = delegate { };
        public event Action IsLockedRatioChanged = delegate { };
        public event Action CloseButtonClicked = delegate { };
        public event Action OkButtonClicked = delegate { };
        public event Action CustomSelected = delegate { };
    }

    public class ScreenshotTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "shotlight-" + Guid.NewGuid().ToString("N"));

        public ScreenshotTests()
        {
            Directory.CreateDirectory(dir);
            AppConfig.OutputAutoSaveDir = dir;
            Initialization.GetIfRegisteredCallback = () => true;
        }

        public void Dispose()
        {
            Initialization.GetIfRegisteredCallback = null;
            ScreenPinForm.CloseAll();
            Directory.Delete(dir, true);
        }

        private static Bitmap White(int w, int h)
        {
            var bmp = new Bitmap(w, h);
            using (var g = Graphics.FromImage(bmp)) g.Clear(Color.White);
            return bmp;
        }

        private static Bitmap Load(string path)
        {
            using (var stream = new MemoryStream(File.ReadAllBytes(path))) return new Bitmap(stream);
        }

        private static bool IsRed(Color c) { return c.R > 200 && c.G < 80 && c.B < 80; }

        [Fact]
        public void CaptureRectangle_ReadsTheScreen()
        {
            using (var form = new Form { BackColor = Color.Blue, FormBorderStyle = FormBorderStyle.None, StartPosition = FormStartPosition.Manual, Bounds = new Rectangle(40, 40, 120, 80), TopMost = true })
            {
                form.Show();
                for (int i = 0; i < 20; i++) { Application.DoEvents(); System.Threading.Thread.Sleep(20); }
                using (var image = (Bitmap)Screenshot.CaptureRectangle(new Rectangle(60, 60, 40, 30)))
                {
                    Assert.Equal(new Size(40, 30), image.Size);
                    Color c = image.GetPixel(20, 15);
                    Assert.True(c.B > 200 && c.R < 50 && c.G < 50, c.ToString());
                }
            }
        }

        [Fact]
        public void DrawRectangleAndArrow_UndoArrow_SavesRectangleOnly()
        {
            using (var surface = new DrivenSurface(White(200, 100)))
            {
                surface.DrawingMode = DrawingModes.Rectangle;
                surface.Drag(20, 20, 80, 60);
                surface.DrawingMode = DrawingModes.Arrow;
                surface.Drag(100, 20, 180, 80);
                string path = Path.Combine(dir, "edit.png");

                Assert.True(new FileDestination(path).Export(surface, false));
                using (var saved = Load(path))
                {
                    Assert.True(IsRed(saved.GetPixel(20, 40)), "rectangle's left edge");
                    Assert.True(IsRed(saved.GetPixel(170, 72)), "arrow head");
                    Assert.Equal(Color.White.ToArgb(), saved.GetPixel(50, 40).ToArgb());
                }

                surface.Undo();
                Assert.True(new FileDestination(path).Export(surface, false));
                using (var saved = Load(path))
                {
                    Assert.True(IsRed(saved.GetPixel(20, 40)), "rectangle stays");
                    Assert.Equal(Color.White.ToArgb(), saved.GetPixel(170, 72).ToArgb());
                }
            }
        }

        [Fact]
        public void BrushHighlighter_MarksTheBandAlongTheStroke()
        {
            using (var surface = new DrivenSurface(White(200, 100)))
            {
                surface.DrawingMode = DrawingModes.Freelight;
                surface.Drag(20, 50, 180, 50);
                string path = Path.Combine(dir, "highlight.png");

                Assert.True(new FileDestination(path).Export(surface, false));
                using (var saved = Load(path))
                {
                    Assert.NotEqual(Color.White.ToArgb(), saved.GetPixel(100, 52).ToArgb());
                    Assert.Equal(Color.White.ToArgb(), saved.GetPixel(100, 80).ToArgb());
                }
            }
        }

        [Fact]
        public void CaptureForm_SavesSelectedRegion_ThenToLastFolder_AndPins()
        {
            string saved = null;
            Screenshot.OnScreenshotFileSavedCallback = p => saved = p;
            using (var surface = new CaptureSurface(White(300, 200)))
            using (var form = new CaptureForm(surface, false))
            {
                form.SelectCanvas(new Rectangle(50, 40, 100, 60));
                string path = Path.Combine(dir, "sub", "region.png");
                Assert.True(form.SaveToFile(path));
                Assert.Equal(path, saved);
                using (var image = Load(path)) Assert.Equal(new Size(100, 60), image.Size);

                Assert.True(form.SaveToLastFolder());
                Assert.Equal(Path.Combine(dir, "sub"), Path.GetDirectoryName(form.SavedPath));
                Assert.Equal(".png", Path.GetExtension(form.SavedPath));

                Assert.True(form.Pin());
                Assert.Single(ScreenPinForm.Pins);
                Assert.Equal(new Size(100, 60), ScreenPinForm.Pins[0].Surface.Image.Size);
            }
            Screenshot.OnScreenshotFileSavedCallback = null;
        }

        /// <summary>
        /// The recorder's region selection: the host's setting window stays above the capture
        /// form, and with its ratio locked a corner drag keeps the region's proportions.
        /// </summary>
        [Fact]
        public void SelectRegion_SettingWindowIsOwned_AndItsRatioLockHolds()
        {
            var window = new LockedSettingWindow();
            using (var surface = new DrivenSurface(White(400, 300)) { MinSize = 100 })
            using (var form = new CaptureForm(surface, true))
            {
                form.AttachSettingWindow(window);
                form.Show();
                form.SelectCanvas(new Rectangle(50, 50, 200, 100));
                surface.Refresh();
                surface.Drag(250, 150, 350, 170);

                Assert.Same(form, window.OwnerForm);
                Assert.Equal(new Rectangle(50, 50, 240, 120), surface.CanvasRectangle);
            }
        }

        [Fact]
        public void PopupDialog_Opens()
        {
            using (var form = new PopupFrameForm())
            {
                form.Show();
                Application.DoEvents();
                Assert.True(form.Visible);
            }
        }

        [Fact]
        public void Outputs_CarryWatermark_OnlyWhenNotRegistered()
        {
            Initialization.WatermarkText = "Trial Version";
            Initialization.UseImageWatermark = false;
            using (var surface = new CaptureSurface(White(400, 200)))
            using (var form = new CaptureForm(surface, false))
            {
                form.SelectCanvas(new Rectangle(0, 0, 400, 200));
                string plain = Path.Combine(dir, "plain.png"), marked = Path.Combine(dir, "marked.png");
                Assert.True(form.SaveToFile(plain));
                Initialization.GetIfRegisteredCallback = () => false;
                Assert.True(form.SaveToFile(marked));
                Assert.Equal(0, CountNonWhite(Load(plain)));
                Assert.True(CountNonWhite(Load(marked)) > 100);
            }
            using (var image = White(400, 200))
            {
                Screenshot.AddWatermark(image);
                Assert.True(CountNonWhite(image) > 100);
            }
        }

        /// <summary>
        /// 005's screenshot: the quick save (Enter) goes to the host's folder in its format, with
        /// the trial mark even when the host named neither a mark nor itself.
        /// </summary>
        [Fact]
        public void QuickSave_GoesToTheHostsFolderAndFormat_WithTheTrialMark()
        {
            AppConfig.OutputLastSaveDir = "";
            AppConfig.OutputAutoSaveFormat = "bmp";
            Initialization.WatermarkText = Initialization.AppName = "";
            Initialization.UseImageWatermark = false;
            Initialization.GetIfRegisteredCallback = () => false;
            using (var surface = new CaptureSurface(White(400, 200)))
            using (var form = new CaptureForm(surface, false))
            {
                form.SelectCanvas(new Rectangle(0, 0, 400, 200));
                Assert.True(form.SaveToLastFolder());
                Assert.Equal(dir, Path.GetDirectoryName(form.SavedPath));
                Assert.Equal(".bmp", Path.GetExtension(form.SavedPath));
                Assert.True(CountNonWhite(Load(form.SavedPath)) > 100);
            }
        }

        private static int CountNonWhite(Bitmap bmp)
        {
            int n = 0;
            for (int y = 0; y < bmp.Height; y += 2)
                for (int x = 0; x < bmp.Width; x += 2)
                    if (bmp.GetPixel(x, y).ToArgb() != Color.White.ToArgb()) n++;
            return n;
        }
    }
}
