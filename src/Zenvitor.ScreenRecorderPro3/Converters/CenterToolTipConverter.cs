/*
 * Computes horizontal offsets for placing popups or tooltips relative to a target, and the
 * converter parameter chooses the formula. Without a matching parameter it centres values[1] over
 * values[0]. Inputs are boxed doubles, and a failed cast or missing value is swallowed and yields
 * 0.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    internal class CenterToolTipConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (parameter!=null&&parameter.ToString()== "EditAudioVolumn")
                {
                    //控件的宽度
                    double pathWidth = (double) values[0];
                    //文本框的宽度
                    double sizeWidth = (double) values[1];
                    // Shifts left by half the text width so the text centres on the anchor; e.g. a
                    // width of 80 gives -40.
                    return (sizeWidth / 2) * -1;
                }
                else if (parameter != null && parameter.ToString() == "TeleprompterFontSize")
                {
                    double arg1 =(double) values[0];
                    double arg2 = (double)values[1];
                    // Half the difference of the two sizes; e.g. 30 and 20 give 5.
                    return (arg1 - arg2) / 2;
                }
                else if (parameter != null && parameter.ToString() == "EditExportPop")
                {
                    double pathWidth = (double)values[0];
                    double textSize = (double)values[1];
                    // The text size falls into three bands. Below 120 the offset follows the text
                    // size plus 34, above 184 it is pinned to 184, and in between it uses 150.
                    // E.g. pathWidth 20 with textSize 100 gives -(114 / 2) = -57.
                    if (textSize < 120)
                    {
                        return ((textSize - pathWidth + 34)/2)*(-1);
                    }
                    else if (textSize > 184)
                    {
                        return ((184 - pathWidth) / 2) * (-1);
                    }
                    else
                    {
                        return ((150 - pathWidth) / 2) * (-1);
                    }
                }
                else if (parameter != null && parameter.ToString() == "popRecordingStop")
                {
                    double pathWidth = (double)values[0];
                    double textWidth = (double)values[1];
                    // Aligns to the right edge with a 22-pixel gap: pathWidth 200 and textWidth 80
                    // give 98.
                    return (pathWidth - textWidth - 22);
                }
                // Default centring: 200 and 80 give 60.
                return ((double) values[0] / 2) - ((double) values[1] / 2);
            }
            catch
            {

            }

            return 0;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
