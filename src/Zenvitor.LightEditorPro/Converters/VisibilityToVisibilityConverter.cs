/*
 * Inverts one Visibility, or combines several with any/all rules chosen by a parameter string, and
 * offers a shared instance for use from code. The single-value Convert and ConvertBack are
 * identical, and only Visible becomes Collapsed. The multi-value Convert reads "|V" as any visible
 * and "&V" as all visible, with "!" giving the inverted result; any other parameter follows the
 * same rule as "&!V".
 */
using System;
using System.Windows;
using System.Windows.Data;
using Zenvitor.LightEditorPro;
using System.Linq;
namespace Zenvitor.LightEditorPro.Converters
{
    public class VisibilityToVisibilityConverter : IValueConverter, IMultiValueConverter
    {
        /// <summary>
        /// 获得一个实例 就可以直接调用convert
        /// </summary>
        public static VisibilityToVisibilityConverter Instance 
        {
            get
            {
                // Created on first access and then reused; the class has no instance fields, so
                // one instance serves every caller.
                return _instance ?? (_instance = new VisibilityToVisibilityConverter());
            }
        }

        private static VisibilityToVisibilityConverter _instance = null;

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Anything that is not Visibility.Visible, including Hidden, null or another type,
            // becomes Visible.
            if (!(value is Visibility) || (Visibility)value != Visibility.Visible)
                return Visibility.Visible;
            else
                return Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (!(value is Visibility) || (Visibility)value != Visibility.Visible)
                return Visibility.Visible;
            else
                return Visibility.Collapsed;
        }

        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // An empty array gives Collapsed for "|V" and "|!V" and Visible for the others, since
            // Any is false and All is true on no items.
            if (values == null)
                return Visibility.Visible;

            switch((parameter?.ToString()??""))
            {
                case "|V":
                    // Every item must be a Visibility; Cast throws InvalidCastException otherwise,
                    // and nothing in this method catches it.
                    return values.Cast<Visibility>().Any(item => item == Visibility.Visible) ? Visibility.Visible : Visibility.Collapsed;
                case "&V":
                    return values.Cast<Visibility>().All(item => item == Visibility.Visible) ? Visibility.Visible : Visibility.Collapsed;
                case "|!V":
                    // Visible as soon as one item is not Visible, e.g. Visible, Collapsed gives
                    // Visible.
                    return values.Cast<Visibility>().All(item => item == Visibility.Visible) ? Visibility.Collapsed : Visibility.Visible;
                case "&!V":
                    return values.Cast<Visibility>().Any(item => item == Visibility.Visible) ? Visibility.Collapsed : Visibility.Visible;
                default:
                    // The same result as "&!V": Collapsed on the first Visible item, Visible when
                    // there is none.
                    foreach (Visibility val in values)
                    {
                        if (val == Visibility.Visible)
                            return Visibility.Collapsed;
                    }
                    return Visibility.Visible;
            }
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
