/*
 * Converts between a System.Drawing.Rectangle and a WPF Rect, and can optionally grow the
 * rectangle by the same amount on every side.
 */
using System;
using System.Drawing;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    class RectangleToRectConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                if (value is Rectangle)
                {
                    Rectangle rect = (Rectangle)value;
                    int offset;
                    // An integer parameter expands every side by that amount, so offset 5 on (10,
                    // 20, 100, 50) gives (5, 15, 110, 60). A negative value shrinks the rectangle,
                    // and a non-numeric parameter leaves it unchanged.
                    if ((parameter != null) && int.TryParse(parameter.ToString(), out offset))
                    {
                        return new System.Windows.Rect(rect.Left - offset, rect.Top - offset, rect.Width + 2*offset, rect.Height + 2*offset);
                    }
                    else
                    {
                        return new System.Windows.Rect(rect.Left, rect.Top, rect.Width, rect.Height);
                    }
                }
            }
            catch (Exception)
            {
            }
            // Anything that is not a Rectangle becomes an empty Rect at the origin.
            return new System.Windows.Rect(0, 0, 0, 0);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                if (value is System.Windows.Rect)
                {
                    System.Windows.Rect windowsRect = (System.Windows.Rect)value;
                    // ConvertBack does not remove any offset that Convert applied. The int casts
                    // truncate fractional coordinates toward zero, so 10.7 becomes 10.
                    return new Rectangle((int)windowsRect.Left, (int)windowsRect.Top, (int)windowsRect.Width, (int)windowsRect.Height);
                }
            }
            catch (Exception)
            {
            }
            return new Rectangle(0, 0, 0, 0);
        }
    }
}
