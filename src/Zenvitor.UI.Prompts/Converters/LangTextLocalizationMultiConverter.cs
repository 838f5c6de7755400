using System;
using System.Linq;
using System.Windows.Data;
using Zenvitor.UI.Prompts.Localization;

namespace Zenvitor.UI.Prompts.Converters
{
    /// <summary>
    /// Localizes the key in the second bound value; the first (L10N.CurLangInfo) is bound only so
    /// that a language change refreshes the text.
    /// </summary>
    class LangTextLocalizationMultiConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return L10N.Get(System.Convert.ToString(values?.ElementAtOrDefault(1) ?? ""));
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
