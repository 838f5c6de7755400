/*
 * Converts between a comma-separated rectangle string and System.Drawing and WPF rectangle types.
 */
using System;
using System.Drawing;
using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class RectangleHelper
    {
        /// <summary>
        /// Parses "x,y,width,height": "10,20,300,200" gives Rectangle(10,20,300,200). Null or empty
        /// text, fewer than four parts, or any of the first four not an integer, as in "10,20,300"
        /// or "10,a,300,200", gives Rectangle.Empty. Parts after the fourth are ignored.
        /// </summary>
        public static Rectangle RectangleFromString(string str)
        {
            if (string.IsNullOrEmpty(str))
                return Rectangle.Empty;

            char[] delimeters = { ',' };
            string[] strRes = str.Split(delimeters);

            if (strRes.Length < 4)
                return Rectangle.Empty;

            int[] result = new int[4];
            for (int i = 0; i < result.Length; i++)
            {
                int value = 0;
                if (int.TryParse(strRes[i], out value))
                {
                    result[i] = value;
                }
                else
                {
                    return Rectangle.Empty;
                }
            }
            return new Rectangle(result[0], result[1], result[2], result[3]);
        }

        /// <summary>
        /// Copies the same four integer values into a WPF Rect.
        /// </summary>
        public static Rect ToRect(Rectangle rect)
        {
            return new Rect(rect.Left, rect.Top, rect.Width, rect.Height);
        }
    }
}
