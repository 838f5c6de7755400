/*
 * Builds a closed GraphicsPath for a rectangle with the corners chosen by RoundStyle rounded.
 * Rounded corners are quarter arcs added clockwise from the top-left. GraphicsPath joins each new
 * arc or line to the previous end point with a straight segment, so straight edges and square
 * corners come from those joins and from CloseFigure.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.BaseForms
{
    internal static class GraphicsPathHelper
    {
        /// <summary>
        /// radius is the width and height of each arc's bounding box, so corners bend with half
        /// that radius; correction pulls the right and bottom edges in by one pixel. Example: rect
        /// (0,0,100,50), radius 10 and correction true put the right arcs at x 89 and the bottom
        /// arcs at y 39.
        /// </summary>
        public static GraphicsPath CreatePath(Rectangle rect, int radius, RoundStyle style, bool correction)
        {
            var path = new GraphicsPath();
            int c = correction ? 1 : 0;

            switch (style)
            {
                case RoundStyle.All:
                    path.AddArc(rect.X, rect.Y, radius, radius, 180, 90);
                    path.AddArc(rect.Right - radius - c, rect.Y, radius, radius, 270, 90);
                    path.AddArc(rect.Right - radius - c, rect.Bottom - radius - c, radius, radius, 0, 90);
                    path.AddArc(rect.X, rect.Bottom - radius - c, radius, radius, 90, 90);
                    break;
                case RoundStyle.Left:
                    path.AddArc(rect.X, rect.Y, radius, radius, 180, 90);
                    path.AddLine(rect.Right - c, rect.Y, rect.Right - c, rect.Bottom - c);
                    path.AddArc(rect.X, rect.Bottom - radius - c, radius, radius, 90, 90);
                    break;
                case RoundStyle.Right:
                    path.AddArc(rect.Right - radius - c, rect.Y, radius, radius, 270, 90);
                    path.AddArc(rect.Right - radius - c, rect.Bottom - radius - c, radius, radius, 0, 90);
                    path.AddLine(rect.X, rect.Bottom - c, rect.X, rect.Y);
                    break;
                case RoundStyle.Top:
                    path.AddArc(rect.X, rect.Y, radius, radius, 180, 90);
                    path.AddArc(rect.Right - radius - c, rect.Y, radius, radius, 270, 90);
                    path.AddLine(rect.Right - c, rect.Bottom - c, rect.X, rect.Bottom - c);
                    break;
                case RoundStyle.Bottom:
                    path.AddArc(rect.Right - radius - c, rect.Bottom - radius - c, radius, radius, 0, 90);
                    path.AddArc(rect.X, rect.Bottom - radius - c, radius, radius, 90, 90);
                    path.AddLine(rect.X, rect.Y, rect.Right - c, rect.Y);
                    break;
                case RoundStyle.BottomLeft:
                    path.AddArc(rect.X, rect.Bottom - radius - c, radius, radius, 90, 90);
                    path.AddLine(rect.X, rect.Y, rect.Right - c, rect.Y);
                    path.AddLine(rect.Right - c, rect.Y, rect.Right - c, rect.Bottom - c);
                    break;
                case RoundStyle.BottomRight:
                    path.AddArc(rect.Right - radius - c, rect.Bottom - radius - c, radius, radius, 0, 90);
                    path.AddLine(rect.X, rect.Bottom - c, rect.X, rect.Y);
                    path.AddLine(rect.X, rect.Y, rect.Right - c, rect.Y);
                    break;
                // Any other style yields a plain rectangle, ignoring radius and correction.
                default:
                    path.AddRectangle(rect);
                    break;
            }

            // Closes the last edge back to the start; the caller owns and must dispose the
            // returned path.
            path.CloseFigure();
            return path;
        }
    }
}
