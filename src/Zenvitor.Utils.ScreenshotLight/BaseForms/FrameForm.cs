using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenshotLight.BaseForms;

namespace Zenvitor.Utils.ScreenshotLight
{
    /// <summary>
    /// A dialog in the library's look: a dark header with the title and a close button, the
    /// content, and (with BottomPanel) a button strip at the bottom.
    /// </summary>
    internal class FrameForm : ShadowedForm
    {
        protected static readonly int HEADER_HEIGHT = DpiProcessor.GetScaledValue(30, ScaleXY.Y);
        protected static readonly int BOTTOM_HEIGHT = DpiProcessor.GetScaledValue(50, ScaleXY.Y);
        private static readonly Brush headerBrush = new SolidBrush(Color.FromArgb(0x33, 0x33, 0x33));
        private static readonly Brush bottomBrush = new SolidBrush(Color.FromArgb(0x2a, 0x2a, 0x2a));
        private static readonly Brush titleBrush = new SolidBrush(Color.FromArgb(0xdd, 0xdd, 0xdd));

        public FrameForm()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
            BackColor = Color.FromArgb(0x40, 0x40, 0x40);
            ForeColor = Color.White;
            Padding = new Padding(0, HEADER_HEIGHT, 0, 0);
            RoundStyle = RoundStyle.All;
        }

        /// <summary>Whether the bottom button strip is drawn.</summary>
        public bool BottomPanel { get; set; }

        protected Rectangle GetCloseButtonRect()
        {
            int side = HEADER_HEIGHT - 8;
            return new Rectangle(Width - side - 4, 4, side, side);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            e.Graphics.FillRectangle(headerBrush, 0, 0, Width, HEADER_HEIGHT);
            e.Graphics.DrawString(Text, Fonts.Font12, titleBrush, new Rectangle(8, 0, Width - HEADER_HEIGHT - 8, HEADER_HEIGHT), StrFormat.VCenteredHNear);
            Image close = ResMgr.Table.PopupCloseNormal;
            if (close != null)
            {
                e.Graphics.DrawImage(close, GetCloseButtonRect());
            }
            if (BottomPanel)
            {
                e.Graphics.FillRectangle(bottomBrush, 0, Height - BOTTOM_HEIGHT, Width, BOTTOM_HEIGHT);
            }
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            if (e.Button == MouseButtons.Left && GetCloseButtonRect().Contains(e.Location))
            {
                OnCloseButtonClicked();
            }
        }

        protected virtual void OnCloseButtonClicked()
        {
            DoClose();
        }
    }
}
