/*
 * Produces a number from bound values, and the parameter chooses the formula. TaskRecordArea
 * halves values[0] when the flag in values[1] is set. TaskRecordScreenDevices always halves it.
 * EditPopup multiplies two values. An unknown parameter or a failed cast returns 0.
 */
using System;
using System.Windows.Data;
using Zenvitor.ScreenRecorderPro3.Views.Recording;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    internal class MultiConditionValueConverter:IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                var type = (parameter ?? "").ToString();
                if (type == "TaskRecordArea")
                {
                    double x = (double)values[0];
                    bool isShow = (bool)values[1];
                    // E.g. width 400 gives 200 when the flag is set and 400 when it is not.
                    if (isShow)
                        return x / 2;
                    return  x;

                }else if (type == "TaskRecordScreenDevices")
                {
                    double x = (double)values[0];
                    return x / 2;
                }else if(type=="EditPopup")
                {
                    double width = (double)(values[0] ?? 1);
                    double height = (double)(values[1] ?? 1);
                    // Both inputs are read as doubles and multiplied; e.g. 1.5 and 0.5 give 0.75.
                    return width * height;
                }

            }
            catch
            {

            }
            // Returned as a boxed int, not a double.
            return 0;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
