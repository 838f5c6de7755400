using System.Drawing;

namespace Zenvitor.Utils.Imaging
{
    /// <summary>
    /// Turns a start point and a signed size (as a drag gives it) into a rectangle with a positive
    /// width and height, e.g. (10, 10, -4, 6) gives (6, 10, 4, 6).
    /// </summary>
    public static class GuiRectangle
    {
        public static Rectangle GetGuiRectangle(int left, int top, int width, int height)
        {
            if (width < 0)
            {
                left += width;
                width = -width;
            }
            if (height < 0)
            {
                top += height;
                height = -height;
            }
            return new Rectangle(left, top, width, height);
        }
    }

    public static class Colors
    {
        /// <summary>
        /// A colour draws something when it is not empty and not fully transparent.
        /// </summary>
        public static bool IsVisible(this Color color)
        {
            return !color.IsEmpty && color.A > 0;
        }
    }
}
