/*
 * Holds several unrelated one-way transforms, and the parameter picks one by name. They cover time
 * formatting, null or empty tests, width and margin adjustments, an opacity percentage and
 * index-to-visibility checks. A null parameter, an unknown name or a thrown exception returns the
 * int 0.
 */
using Zenvitor.Media.Editing.Extension;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class ConvertToValue : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                string p = (parameter ?? "") as string;
                switch (p)
                {
                    case "FFFFormat":
                        // The value is converted to long before the Tohhmmssfff extension formats
                        // it.
                        return System.Convert.ToInt64(value).Tohhmmssfff();
                    case "NullToBool":
                        return value != null;
                    case "NullEmptyToBool":
                        // Whitespace still counts as non-empty, because only the exact empty
                        // string is tested.
                        return value != null && !(value.ToString() == "");
                    case "NullEmptyToVisb":
                        return (value !=null&&!(value.ToString() == ""))?Visibility.Visible:Visibility.Collapsed;

                    case "SubtileListWidth":
                        return System.Convert.ToDouble(value) - 10;
                    case "SubtileListWidth2":
                        return System.Convert.ToDouble(value) - 16;
                    case "ListMargin":
                        Visibility b = (Visibility)value;
                        // A value that is not a Visibility throws here and ends in the fallback 0.
                        return b == Visibility.Visible ? new Thickness(0, 0, 10, 0) : new Thickness(0, 0, 0, 0);
                    case "AssOpacityPersent":
                        // Inverts a 0 to 255 alpha into a transparency percentage: 255 gives 0, 0
                        // gives 100, and 128 gives 100 - Math.Round(50.196) = 50.
                        return 100 - Math.Round(System.Convert.ToInt32(value) / 255d * 100, 0);
                    case "Figure0":
                        return System.Convert.ToInt32(value) == 0 ? Visibility.Visible : Visibility.Collapsed;
                    case "Figure1":
                        return System.Convert.ToInt32(value) == 1 ? Visibility.Visible : Visibility.Collapsed;
                }
            }
            catch { }

            return 0;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
