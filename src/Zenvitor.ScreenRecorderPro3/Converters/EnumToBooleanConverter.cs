/*
 * Serves two binding styles. With the parameter Text, Pic or Preview it maps a RadioEnum watermark
 * choice to a Visibility. With any other parameter it acts as a radio-button adapter: it compares
 * the value with the parameter, and on the way back it returns the parameter when checked.
 */
using System;
using System.Windows;
using System.Windows.Data;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    class EnumToBooleanConverter : IValueConverter
    {        
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (parameter != null && parameter.ToString() == "Text")
            {
                return (RadioEnum) value == RadioEnum.TextWaterMark ? Visibility.Visible : Visibility.Collapsed;
            }
            else if (parameter != null && parameter.ToString() == "Pic")
            {
                return (RadioEnum) value == RadioEnum.PicWaterMark ? Visibility.Visible : Visibility.Collapsed;
            }
            else if (parameter != null && parameter.ToString() == "Preview")
            {
                // Preview shows for either watermark kind and collapses for every other RadioEnum
                // value.
                return (RadioEnum) value == RadioEnum.PicWaterMark || (RadioEnum) value == RadioEnum.TextWaterMark
                    ? Visibility.Visible
                    : Visibility.Collapsed;
            }
            else
            {
                // Equals compares the boxed value with the parameter, so an enum source matches
                // only a parameter of that same enum type. A plain string parameter compares false
                // against an enum value.
                return value != null && value.Equals(parameter);
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // An unchecked button returns Binding.DoNothing, which leaves the source untouched;
            // only the newly checked button writes its parameter back.
            return value != null && value.Equals(true) ? parameter : Binding.DoNothing;
        }
    }
}
