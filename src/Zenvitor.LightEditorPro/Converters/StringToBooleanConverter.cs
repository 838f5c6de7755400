/*
 * Tests whether a bound value's string form equals the converter parameter, for a checked state
 * tied to one option, and writes the parameter back when checked.
 */
using System;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class StringToBooleanConverter : IValueConverter
    {
        public object Convert(
            object value, System.Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            try
            {
                // A null parameter and a null value are replaced by different strings, so two
                // nulls compare unequal.
                string para = System.Convert.ToString(parameter ?? "##");
                string val = System.Convert.ToString(value ?? "#");
                return para == val;
            }
            // ReSharper disable once EmptyGeneralCatchClause
            catch
            {
            }

            return false;
        }

        public object ConvertBack(object value, System.Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            // Only true writes the parameter to the source; false or null returns
            // Binding.DoNothing, so unchecking leaves the source unchanged.
            return (value != null && value.Equals(true)) ? parameter : Binding.DoNothing;
        }
    }
}
