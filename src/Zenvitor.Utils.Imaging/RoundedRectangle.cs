using System;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.Imaging
{
    /// <summary>
    /// Closed paths of rectangles with rounded corners; the radius is cut to half the shorter side.
    /// </summary>
    public static class RoundedRectangle
    {
        public static GraphicsPath Create(int x, int y, int width, int height, int radius)
        {
            GraphicsPath path = new GraphicsPath();
            int d = Math.Min(radius * 2, Math.Min(width, height));
            if (d <= 0)
            {
                path.AddRectangle(new System.Drawing.Rectangle(x, y, width, height));
                return path;
            }
            path.AddArc(x, y, d, d, 180, 90);
            path.AddArc(x + width - d, y, d, d, 270, 90);
            path.AddArc(x + width - d, y + height - d, d, d, 0, 90);
            path.AddArc(x, y + height - d, d, d, 90, 90);
            path.CloseFigure();
            return path;
        }

        /// <summary>The same path under the name the capture tips use.</summary>
        public static GraphicsPath Create2(int x, int y, int width, int height, int radius)
        {
            return Create(x, y, width, height, radius);
        }
    }
}
