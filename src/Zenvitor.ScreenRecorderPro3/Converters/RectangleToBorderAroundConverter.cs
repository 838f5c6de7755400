/*
 * Maps a System.Drawing.Rectangle to a WPF Point at one of its corners, chosen by the parameter
 * string. Left and top corners move 5 units outward, while right and bottom corners sit on the far
 * edge itself. For a rectangle at (10, 20) sized 100 x 50, "left_top" gives (5, 15) and
 * "right_buttom" gives (110, 70).
 */
using System;
using System.Drawing;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    class RectangleToBorderAroundConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                if (value is Rectangle)
                {
                    Rectangle rect = (Rectangle)value;
                    if (parameter != null)
                    {
                        switch(parameter as string)
                        {
                            case "left_top":
                                return new System.Windows.Point(rect.Left - 5, rect.Top - 5);
                            case "right_top":
                                return new System.Windows.Point(rect.Left + rect.Width, rect.Top - 5);
                            case "left_buttom":
                                return new System.Windows.Point(rect.Left - 5, rect.Top + rect.Height);
                            case "right_buttom":
                                return new System.Windows.Point(rect.Left + rect.Width, rect.Top + rect.Height);

                        }
                    }
                    // A null or unrecognized parameter falls through to the rectangle's own
                    // top-left corner, with no shift.
                    return new System.Windows.Point(rect.Left, rect.Top);
                }
            }
            catch (Exception)
            {
            }
            // Input that is not a Rectangle gives the origin.
            return new System.Windows.Point(0, 0);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return new System.Windows.Point(0, 0);
        }
    }
}
