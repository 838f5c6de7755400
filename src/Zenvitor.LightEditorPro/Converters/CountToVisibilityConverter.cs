using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using Zenvitor.LightEditorPro.Localization;

namespace Zenvitor.LightEditorPro.Converters
{
    /// <summary>A count above 0 shows the element.</summary>
    public class CountToVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return System.Convert.ToInt32(value ?? 0) > 0 ? Visibility.Visible : Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return Binding.DoNothing;
        }
    }

    /// <summary>The text of the language key given as parameter, with the value put in its {0}.</summary>
    public class StringFormatExConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var format = LangEx.Get(parameter as string ?? "");
            try
            {
                return string.Format(format, value);
            }
            catch (FormatException)
            {
                return format;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return Binding.DoNothing;
        }
    }
}
