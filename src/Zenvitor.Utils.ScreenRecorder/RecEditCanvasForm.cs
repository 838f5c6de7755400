using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenRecorder.BaseForms;
using Zenvitor.Utils.ScreenRecorder.Recording.Edit;

namespace Zenvitor.Utils.ScreenRecorder
{
    /// <summary>
    /// Quick-edit canvas: while an element is dragged out, this form covers the edit region and
    /// shows the captured frame with the element on it. Elements are in RecEditForm client
    /// coordinates; Offset is the edit region's client origin, so it is subtracted.
    /// </summary>
    public class RecEditCanvasForm : BaseForm
    {
        private Image backImage;

        public RecEditCanvasForm()
        {
            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.Manual;
            ShowInTaskbar = false;
            TopMost = true;
            DoubleBuffered = true;
            DisableUserClose = true;
        }

        /// <summary>
        /// The captured frame; replacing it disposes the previous one.
        /// </summary>
        public Image BackImage
        {
            get { return backImage; }
            set
            {
                if (backImage != null && backImage != value)
                {
                    backImage.Dispose();
                }
                backImage = value;
                Invalidate();
            }
        }

        public Point Offset { get; set; }

        public EditElement DrawingElement { get; set; }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (BackImage != null)
            {
                e.Graphics.DrawImage(BackImage, 0, 0, BackImage.Width, BackImage.Height);
            }
            if (DrawingElement != null)
            {
                var state = e.Graphics.Save();
                e.Graphics.TranslateTransform(-Offset.X, -Offset.Y);
                DrawingElement.Draw(e.Graphics);
                e.Graphics.Restore(state);
            }
        }
    }
}
