/*
 * Ellipse shape that reuses RectangleElement's fields, pens and bounds, drawing the ellipse
 * inscribed in DrawingBounds.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    public class EllipseElement : RectangleElement
    {
        public override void Draw(Graphics graphics)
        {
            var mode = graphics.SmoothingMode;
            graphics.SmoothingMode = SmoothingMode.AntiAlias;
            if (drawingPen != null && drawingPen.Width > 0)
            {
                graphics.DrawEllipse(drawingPen, DrawingBounds);
            }
            graphics.SmoothingMode = mode;
        }

        public override bool ClickableAt(int x, int y)
        {
            using (GraphicsPath path = new GraphicsPath())
            {
                path.AddEllipse(DrawingBounds);
                // Only the outline widened by widdenPen counts, so a click inside the ellipse does
                // not hit it.
                return path.IsOutlineVisible(x, y, widdenPen);
            }
        }
    }
}
