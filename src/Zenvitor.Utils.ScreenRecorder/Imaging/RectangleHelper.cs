using System.Drawing;

namespace Zenvitor.Utils.ScreenRecorder.Imaging
{
    internal static class RectangleHelper
    {
        /// <summary>
        /// Parses "x,y,width,height" (as Rectangle values are stored in the settings). Extra parts
        /// are ignored; fewer than four, or one that is not an integer, give Rectangle.Empty.
        /// </summary>
        public static Rectangle RectangleFromString(string str)
        {
            if (string.IsNullOrEmpty(str))
                return Rectangle.Empty;

            string[] parts = str.Split(',');
            if (parts.Length < 4)
                return Rectangle.Empty;

            int[] values = new int[4];
            for (int i = 0; i < values.Length; i++)
            {
                if (!int.TryParse(parts[i], out values[i]))
                    return Rectangle.Empty;
            }
            return new Rectangle(values[0], values[1], values[2], values[3]);
        }
    }
}
