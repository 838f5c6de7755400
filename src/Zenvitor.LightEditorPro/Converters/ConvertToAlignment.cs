/*
 * Binds a group of toggle buttons to one System.Windows.Forms.HorizontalAlignment value, and each
 * button passes its own alignment name as the parameter. Convert checks a button when the bound
 * alignment equals its name. ConvertBack writes that alignment back only when the button becomes
 * checked. Because unchecking writes nothing back, the source ends up holding the last alignment
 * whose button was checked.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class ConvertToAlignment : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                // A value that is not an alignment makes the cast throw, and the catch leaves
                // every button unchecked.
                System.Windows.Forms.HorizontalAlignment a = (System.Windows.Forms.HorizontalAlignment)value;
                string p = parameter as string;
                switch (p)
                {
                    case "Left":
                        return a == System.Windows.Forms.HorizontalAlignment.Left;
                    case "Right":
                        return a == System.Windows.Forms.HorizontalAlignment.Right;
                    case "Center":
                        return a == System.Windows.Forms.HorizontalAlignment.Center;
                    default:
                        // An unknown or null parameter never checks its button.
                        return false;
                }
            }
            catch { }
            return false;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                bool b = (bool)value;
                string p = parameter as string;
                switch (p)
                {
                    case "Left":
                        // Unchecking a button writes nothing back, so the newly checked button
                        // alone sets the alignment.
                        return b ? System.Windows.Forms.HorizontalAlignment.Left : Binding.DoNothing;
                    case "Right":
                        return b ? System.Windows.Forms.HorizontalAlignment.Right : Binding.DoNothing;
                    case "Center":
                        // Center is written back only when the button is checked.
                        return b ? System.Windows.Forms.HorizontalAlignment.Center : Binding.DoNothing;
                    default:
                        // An unknown parameter writes Center back whatever the bool is, unlike the
                        // three named buttons.
                        return System.Windows.Forms.HorizontalAlignment.Center;
                }
            }
            catch { }
            // A non-bool value such as null also writes Center back.
            return System.Windows.Forms.HorizontalAlignment.Center;
        }
    }
}
