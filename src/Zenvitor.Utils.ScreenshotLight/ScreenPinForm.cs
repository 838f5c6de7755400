using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenshotLight.BaseForms;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight
{
    /// <summary>
    /// An image pinned on top of the screen: dragged to move, the wheel zooms (the ratio shows
    /// while zooming), double-click opens the edit toolbar under it, the close button or Esc
    /// closes it.
    /// </summary>
    internal class ScreenPinForm : BaseForm
    {
        private static readonly List<ScreenPinForm> pins = new List<ScreenPinForm>();

        private readonly PinSurface surface;
        private readonly Size imageSize;
        private PinEditForm editForm;
        private Point dragStart;
        private bool dragging;

        /// <summary>Shows the image file at rect (screen coordinates).</summary>
        public static ScreenPinForm ShowPin(string path, Rectangle rect)
        {
            Image image;
            using (var stream = new MemoryStream(File.ReadAllBytes(path)))
            {
                image = new Bitmap(stream);
            }
            var form = new ScreenPinForm(image, rect);
            form.Show();
            return form;
        }

        public static IList<ScreenPinForm> Pins
        {
            get { return pins.AsReadOnly(); }
        }

        public static void CloseAll()
        {
            foreach (ScreenPinForm pin in pins.ToArray())
            {
                pin.Close();
            }
        }

        private ScreenPinForm(Image image, Rectangle rect)
        {
            imageSize = image.Size;
            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.Manual;
            TopMost = true;
            ShowInTaskbar = false;
            KeyPreview = true;
            surface = new PinSurface(image) { Dock = DockStyle.Fill, CloseVisible = true, Ratio = 100 };
            Controls.Add(surface);
            Bounds = new Rectangle(rect.Location, image.Size);
            surface.MouseDown += OnSurfaceMouseDown;
            surface.MouseMove += OnSurfaceMouseMove;
            surface.MouseUp += OnSurfaceMouseUp;
            surface.MouseDoubleClick += (o, e) => StartEditing();
            surface.MouseWheel += OnSurfaceMouseWheel;
            pins.Add(this);
        }

        public PinSurface Surface
        {
            get { return surface; }
        }

        private void OnSurfaceMouseDown(object sender, MouseEventArgs e)
        {
            if (!surface.Editing && e.Button == MouseButtons.Left && !surface.GetCloseButtonRect().Contains(e.Location))
            {
                dragging = true;
                dragStart = e.Location;
            }
        }

        private void OnSurfaceMouseMove(object sender, MouseEventArgs e)
        {
            if (dragging)
            {
                Location = new Point(Left + e.X - dragStart.X, Top + e.Y - dragStart.Y);
            }
        }

        private void OnSurfaceMouseUp(object sender, MouseEventArgs e)
        {
            dragging = false;
            if (!surface.Editing && e.Button == MouseButtons.Left && surface.GetCloseButtonRect().Contains(e.Location))
            {
                Close();
            }
        }

        /// <summary>Each wheel step zooms by 10%, between 10% and 500%.</summary>
        private void OnSurfaceMouseWheel(object sender, MouseEventArgs e)
        {
            if (surface.Editing)
            {
                return;
            }
            surface.Ratio = Math.Max(10, Math.Min(500, surface.Ratio + Math.Sign(e.Delta) * 10));
            surface.RatioVisible = true;
            Size = new Size(imageSize.Width * surface.Ratio / 100, imageSize.Height * surface.Ratio / 100);
            surface.Invalidate();
        }

        /// <summary>Opens the edit toolbar under the pin; finishing merges the drawing into it.</summary>
        public void StartEditing()
        {
            if (editForm != null)
            {
                return;
            }
            surface.Editing = true;
            surface.RatioVisible = false;
            editForm = new PinEditForm(surface) { Owner = this, TopMost = true };
            editForm.Finished += (o, e) => StopEditing();
            editForm.Location = new Point(Left, Bottom + 4);
            editForm.Show();
        }

        public void StopEditing()
        {
            surface.Editing = false;
            if (editForm != null)
            {
                editForm.DoClose();
                editForm = null;
            }
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            if (keyData == Keys.Escape && !surface.KeysLocked)
            {
                if (surface.Editing) StopEditing(); else Close();
                return true;
            }
            if (keyData == (Keys.Control | Keys.Z) && surface.Editing)
            {
                surface.Undo();
                return true;
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            StopEditing();
            pins.Remove(this);
            base.OnFormClosed(e);
            surface.Dispose();
        }
    }

    /// <summary>
    /// The frozen screen for picking a window: the window under the mouse is framed, a click picks
    /// it (ResultWindow), Esc cancels.
    /// </summary>
    internal class CaptureFormWindow : BaseForm
    {
        private readonly CaptureSurface surface;
        private readonly CaptureRectangle hoveredFrame = new CaptureRectangle();
        private readonly List<WindowDetails> windows;
        private WindowDetails hovered;

        public CaptureFormWindow(CaptureSurface surface, List<WindowDetails> windows)
        {
            this.surface = surface;
            this.windows = windows;
            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.Manual;
            Bounds = SystemInformation.VirtualScreen;
            TopMost = true;
            ShowInTaskbar = false;
            KeyPreview = true;
            surface.Dock = DockStyle.Fill;
            surface.ShowCanvasBorder = surface.ShowSizingDots = surface.ShowCanvasSize = false;
            surface.EnableCanvasMoving = false;
            surface.SetCanvasRect(Rectangle.Empty);
            surface.MouseMove += OnSurfaceMouseMove;
            surface.MouseClick += OnSurfaceMouseClick;
            surface.Paint += OnSurfacePaint;
            hoveredFrame.SourceImage = surface.OriginalImage;
            Controls.Add(surface);
        }

        public WindowDetails ResultWindow { get; private set; }

        private void OnSurfaceMouseMove(object sender, MouseEventArgs e)
        {
            Point screen = surface.PointToScreen(e.Location);
            WindowDetails window = windows.Find(w => w.Contains(screen.X, screen.Y));
            window = window?.FindChildUnderPoint(screen.X, screen.Y, true);
            if (window != hovered)
            {
                hovered = window;
                surface.Invalidate();
            }
        }

        private void OnSurfaceMouseClick(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left && hovered != null)
            {
                ResultWindow = hovered;
                DialogResult = DialogResult.OK;
            }
            else if (e.Button == MouseButtons.Right)
            {
                DialogResult = DialogResult.Cancel;
            }
        }

        private void OnSurfacePaint(object sender, PaintEventArgs e)
        {
            if (hovered != null)
            {
                hoveredFrame.Draw(e.Graphics, surface.RectangleToClient(hovered.WindowRect));
            }
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            if (keyData == Keys.Escape)
            {
                DialogResult = DialogResult.Cancel;
                return true;
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }
    }
}
