/*
 * Maps a resource name such as "icon.svg" to an image from ImageResFileHelper, dispatching on the
 * text after the first dot. Both svg and png are loaded by their base name. Empty input, a name
 * without a dot, or any other extension returns an empty string.
 */
using Zenvitor.LightEditorPro.Helpers;
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Converters
{
    class ImageSourceConverter :IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var strValue = System.Convert.ToString(value ?? "");
            if (string.IsNullOrEmpty(strValue))
            {
                return "";
            }

            try
            {
                // With no dot, items[1] throws IndexOutOfRangeException, which is caught. For
                // "a.b.png" only "b" is checked, so nothing is loaded.
                var items = strValue.Split('.');
                switch (items[1])
                {
                    case "svg":
                        return ImageResFileHelper.GetSvgImage(items[0]);
                    case "png":
                        return ImageResFileHelper.GetPngImage(items[0], true);
                    default:
                        break;
                }
            }
            catch (Exception)
            {

            }
            return "";
        }

        public object ConvertBack(object value, Type targetTypes, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
