/*
 * Parses a comma-separated "x,y,width,height" string into a System.Drawing.Rectangle and converts
 * such a rectangle to a WPF Rect.
 */
using System;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class RectangleHelper
    {
        public static System.Drawing.Rectangle RectangleFromString(string str)
        {
            if (string.IsNullOrEmpty(str))
                return System.Drawing.Rectangle.Empty;

            char[] splitChar = new char[] { ',' };
            var strArray = str.Split(splitChar);
            // Fewer than four parts gives Rectangle.Empty, and extra parts are ignored, so
            // "10,20,300,200,5" yields (10,20,300,200).
            if (strArray.Length < 4)
                return System.Drawing.Rectangle.Empty;

            int[] intArray = new int[4];
            for (int i = 0; i < 4; i++)
            {
                int curValue = 0;
                if (int.TryParse(strArray[i], out curValue))
                {
                    intArray[i] = curValue;
                }
                else
                {
                    // Any non-integer value among the first four parts makes the whole result
                    // Rectangle.Empty; surrounding spaces are accepted by int.TryParse.
                    return System.Drawing.Rectangle.Empty;
                }
            }
            return new System.Drawing.Rectangle(intArray[0], intArray[1], intArray[2], intArray[3]);
        }

        public static System.Windows.Rect ToRect(System.Drawing.Rectangle rect)
        {
            // WPF Rect throws ArgumentException for a negative width or height, which a string
            // such as "0,0,-5,10" can produce.
            return new System.Windows.Rect(rect.Left, rect.Top, rect.Width, rect.Height);
        }
    }
}
