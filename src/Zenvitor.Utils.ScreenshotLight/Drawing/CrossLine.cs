/*
 * Draws a crosshair through a given point across the combined bounds of all screens. It draws one
 * vertical and one horizontal line, each flanked by a one-pixel border line on both sides. An
 * optional cross image is then drawn centred on the point. The constructor's flag picks between
 * two sets of pens and images.
 */
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenshotLight.Drawing;
using Zenvitor.Utils.ScreenshotLight.Properties;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    class CrossLine
    {
        private Pen linePen;
        private Pen lineBorderPen;
        private Image crossImg;

        public CrossLine(): this(false)
        {
        }

        public CrossLine(bool lighter)
        {
            // The lighter variant uses a semi-transparent line pen and a light translucent border
            // pen. The default variant uses an opaque line pen with a faint dark border.
            linePen = new Pen(lighter ? Color.FromArgb(153, 172, 233, 169) : Color.FromArgb(255, 62, 62));
            lineBorderPen = new Pen(lighter ? Color.FromArgb(76, 255, 255, 255) : Color.FromArgb(25, 0, 0, 0));
            // The image may be null, in which case Draw skips the centre marker.
            crossImg = lighter ? Resources.cross_lighter : ResMgr.Table.Cross;
        }
        public void Draw(Graphics graphics, Point currentPoint)
        {
            Rectangle screenRect = ScreenProcessor.GetAllScreenBounds();

            // A border line is drawn on a side only when the point is not already on that edge of
            // the screen area, so the flanking pixel stays inside the combined bounds.
            if (currentPoint.X > screenRect.Left)
            {
                graphics.DrawLine(lineBorderPen, currentPoint.X - 1, screenRect.Y, currentPoint.X - 1, screenRect.Height);
            }
            graphics.DrawLine(linePen, currentPoint.X, screenRect.Y, currentPoint.X, screenRect.Height);
            if (currentPoint.X < screenRect.Right)
            {
                graphics.DrawLine(lineBorderPen, currentPoint.X + 1, screenRect.Y, currentPoint.X + 1, screenRect.Height);
            }


            // The horizontal line repeats the same pattern with Y: a border above, the main line,
            // then a border below.
            if (currentPoint.Y > screenRect.Top)
            {
                graphics.DrawLine(lineBorderPen, screenRect.X, currentPoint.Y - 1, screenRect.Width, currentPoint.Y - 1);
            }
            graphics.DrawLine(linePen, screenRect.X, currentPoint.Y, screenRect.Width, currentPoint.Y);
            if (currentPoint.Y < screenRect.Bottom)
            {
                graphics.DrawLine(lineBorderPen, screenRect.X, currentPoint.Y + 1, screenRect.Width, currentPoint.Y + 1);
            }
            
            if (crossImg != null)
            {
                // The image is centred on the point: a 32x32 image at (100,50) fills the rectangle
                // starting at (84,34).
                graphics.DrawImage(crossImg, new Rectangle(currentPoint.X - crossImg.Width / 2, currentPoint.Y - crossImg.Height / 2, crossImg.Width, crossImg.Height));
            }
        }
    }
}
