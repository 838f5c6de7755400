/*
 * Ellipse shape that reuses RectangleElement's fields, pen, brush and IsFilled. It draws the
 * ellipse inscribed in the normalized DrawingBounds, filled with the brush when Fill is on and
 * outlined with the pen otherwise.
 */
using System.Windows;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit
{
    public class EllipseElement : RectangleElement
    {
        public override void Draw()
        {
            using (DrawingContext dc = this.Visual.RenderOpen())
            {
                var rect = this.DrawingBounds;
                if (this.IsFilled)
                {
                    dc.DrawEllipse(drawingBrush, null, new Point(rect.Left + rect.Width / 2, rect.Top + rect.Height / 2), rect.Width / 2, rect.Height / 2);
                }
                else
                {
                    dc.DrawEllipse(null, drawingPen, new Point(rect.Left + rect.Width / 2, rect.Top + rect.Height / 2), rect.Width / 2, rect.Height / 2);
                }
            }
        }
    }
}
