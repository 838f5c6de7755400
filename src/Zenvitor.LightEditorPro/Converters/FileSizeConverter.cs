/*
 * Shows a byte count as megabytes or kilobytes with two decimals, followed by the parameter ("M"
 * or "KB") as the unit. Any other parameter, or a failed cast, falls back to the value's own text.
 * ConvertBack multiplies a double back into bytes for the same two parameters and otherwise
 * returns the input unchanged.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class FileSizeConverter : IValueConverter
    {
        /// <param name="parameter">参数可以是M KB、null</param>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                // The value must be a boxed long; an int throws InvalidCastException, which is
                // caught, and the plain number text is returned.
                long bytes = (long)value;
                if (parameter != null)
                {
                    double size;
                    if (parameter.ToString() == "M")
                    {
                        //mb
                        size = bytes / 1024.0 / 1024.0;
                        // Example: 1572864 bytes / 1024 / 1024 = 1.5, shown as "1.50M".
                        return size.ToString("#0.00") + parameter.ToString();
                    }

                    if (parameter.ToString() == "KB")
                    {
                        //kb
                        size = bytes / 1024.0;
                        return size.ToString("#0.00") + parameter.ToString();
                    }

                }

                //byte
            }
            catch
            {
            }

            return value.ToString();
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                // The result is a double rather than a long: 1.5 with "M" gives 1572864.0.
                double size = (double)value;
                if (parameter != null)
                {
                    if (parameter.ToString() == "M")
                    {
                        return size * 1024.0 * 1024.0;
                    }

                    if (parameter.ToString() == "KB")
                    {
                        return size * 1024.0;
                    }
                }
            }
            catch
            {
            }

            return value;
        }
    }
}
