using System.Drawing;
using System.Drawing.Drawing2D;
using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.Drawing
{
    /// <summary>
    /// Draws the recording region's border on the overlay: a solid or moving dashed frame with the
    /// grippers outside it, the zoom border, and the dimmed area around a zoomed part.
    /// </summary>
    class RecBorderRender
    {
        private static readonly Color BorderColor = Color.FromArgb(255, 0, 120, 255);
        private static readonly Color DashColor = Color.White;

        /// <summary>The length of one dash (and of one gap) of the moving border.</summary>
        public int DashLength { get; } = DpiHelper.GetScaledValue(5, ScaleXY.X);
        /// <summary>The size of the grippers on the left and right edges.</summary>
        public Size VGripperSize { get; } = new Size(DpiHelper.GetScaledValue(6, ScaleXY.X), DpiHelper.GetScaledValue(18, ScaleXY.Y));
        /// <summary>The size of the grippers on the top and bottom edges.</summary>
        public Size HGripperSize { get; } = new Size(DpiHelper.GetScaledValue(18, ScaleXY.X), DpiHelper.GetScaledValue(6, ScaleXY.Y));

        private int BorderWidth => DpiHelper.GetScaledValue(2, ScaleXY.X);

        /// <summary>The region's frame just outside rect.</summary>
        public void DrawBorder(Graphics g, Rectangle rect)
        {
            using (var pen = new Pen(BorderColor, BorderWidth))
                g.DrawRectangle(pen, Outside(rect));
        }

        /// <summary>
        /// The frame of the region select form: a full-screen region's frame goes just inside it,
        /// within bounds, where the frame outside would be off the screen.
        /// </summary>
        public void DrawBorder(Graphics g, Rectangle rect, bool fullScreen, Rectangle bounds)
        {
            if (fullScreen)
                rect = Rectangle.Intersect(Rectangle.Inflate(rect, -BorderWidth, -BorderWidth), bounds);
            DrawBorder(g, rect);
        }

        /// <summary>
        /// The frame, dashed from dashPos when animate is set (solid otherwise), with the grippers
        /// when showGrippers is set.
        /// </summary>
        public void DrawBorderWithAnimate(Graphics g, Rectangle rect, int dashPos, bool animate, bool showGrippers)
        {
            DrawBorder(g, rect);
            if (animate)
            {
                using (var pen = new Pen(DashColor, BorderWidth) { DashPattern = new float[] { DashLength / (float)BorderWidth, DashLength / (float)BorderWidth }, DashOffset = dashPos / (float)BorderWidth })
                    g.DrawRectangle(pen, Outside(rect));
            }
            if (!showGrippers)
                return;
            using (var brush = new SolidBrush(BorderColor))
            {
                int cx = rect.Left + rect.Width / 2, cy = rect.Top + rect.Height / 2;
                g.FillRectangle(brush, cx - HGripperSize.Width / 2, rect.Top - HGripperSize.Height, HGripperSize.Width, HGripperSize.Height);
                g.FillRectangle(brush, cx - HGripperSize.Width / 2, rect.Bottom, HGripperSize.Width, HGripperSize.Height);
                g.FillRectangle(brush, rect.Left - VGripperSize.Width, cy - VGripperSize.Height / 2, VGripperSize.Width, VGripperSize.Height);
                g.FillRectangle(brush, rect.Right, cy - VGripperSize.Height / 2, VGripperSize.Width, VGripperSize.Height);
            }
        }

        /// <summary>The dashed frame of the zoomed part.</summary>
        public void DrawBorderDash(Graphics g, Rectangle rect)
        {
            using (var pen = new Pen(BorderColor, BorderWidth) { DashStyle = DashStyle.Dash })
                g.DrawRectangle(pen, Outside(rect));
        }

        /// <summary>Dims region outside the zoomed part.</summary>
        public void DrawMask(Graphics g, Rectangle region, Rectangle zoomRect)
        {
            using (var mask = new Region(region))
            using (var brush = new SolidBrush(Color.FromArgb(128, 0, 0, 0)))
            {
                mask.Exclude(zoomRect);
                g.FillRegion(brush, mask);
            }
        }

        private Rectangle Outside(Rectangle rect)
        {
            int half = BorderWidth / 2;
            return new Rectangle(rect.X - half, rect.Y - half, rect.Width + half * 2 - 1, rect.Height + half * 2 - 1);
        }
    }
}
