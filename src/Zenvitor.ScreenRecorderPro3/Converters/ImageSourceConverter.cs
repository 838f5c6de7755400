/*
 * Maps a resource file name such as icon.svg or icon.png to an image through ImageResFileHelper.
 * The part before the first dot is the name, and the part after it chooses the loader. A null or
 * empty value, a name with no dot, or any other extension yields an empty string.
 */
using System;
using System.Windows.Data;
using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    internal class ImageSourceConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string img_path = System.Convert.ToString(value);
            if (string.IsNullOrEmpty(img_path)) return "";
            try
            {
                // Only parts[1] is checked, so for a.b.png the part read is b and no case matches.
                // A name without a dot throws on parts[1] and ends in the catch.
                string[] parts = img_path.Split('.');
                switch(parts[1])
                {
                    case "svg":
                        return ImageResFileHelper.GetSvgImage(parts[0]);
                    case "png":
                        return ImageResFileHelper.GetPngImage(parts[0],true);
                }
            }
            catch (Exception)
            {

            }
            return "";
        }

        public object ConvertBack(object value, Type targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
