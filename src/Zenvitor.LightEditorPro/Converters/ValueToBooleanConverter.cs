/*
 * Turns a value into a bool by the rule named in the converter parameter: "False" tests for empty
 * text, "True" for non-empty text, "Voice" for numeric zero, and any other parameter for equality
 * with the value.
 */
using System;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class ValueToBooleanConverter : IValueConverter
    {
        public object Convert(
            object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            if (parameter != null && parameter.ToString() == "False")
            {
                return string.IsNullOrEmpty((value ?? "").ToString());
            }
            else if (parameter != null && parameter.ToString() == "True")
            {
                return !string.IsNullOrEmpty((value ?? "").ToString());
            }
            else if (parameter != null && parameter.ToString() == "Voice")
            {
                // System.Convert.ToInt32 maps null to 0, so a null value yields true; a fractional
                // double is rounded before the test.
                return System.Convert.ToInt32(value) == 0;
            }
            else
            {
                // object.Equals compares type as well as value, so a boxed int 1 does not equal
                // the string "1" given as a parameter.
                return value != null && value.Equals(parameter);
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // true writes the parameter back; false or null leaves the source as it is.
            return (value != null && value.Equals(true)) ? parameter : Binding.DoNothing;
        }
    }
}
