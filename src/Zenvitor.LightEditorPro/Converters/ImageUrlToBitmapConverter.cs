/*
 * Loads an image from a path or URI string into a BitmapImage for display, and returns false when
 * loading fails.
 */
using System;
using System.Windows.Data;
using System.Windows.Media.Imaging;

namespace Zenvitor.LightEditorPro.Converters
{
    class ImageUrlToBitmapConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                string url = (value ?? "").ToString();
                BitmapImage img = new BitmapImage();
                img.BeginInit();
                // With CacheOption OnLoad the image is read fully into memory at load, so the file is not held open.
                img.CacheOption = BitmapCacheOption.OnLoad;
                // IgnoreImageCache makes a file that changed at the same URI load again, instead
                // of reusing an earlier decoded copy.
                img.CreateOptions = BitmapCreateOptions.IgnoreImageCache;
                img.UriSource = new Uri(url, UriKind.RelativeOrAbsolute);
                img.EndInit();
                return img;
            }
            catch { }
            // Any exception during Uri construction or decoding lands here, so the target receives
            // false rather than an image.
            return false;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return new Object[] { Binding.DoNothing };
        }
    }
}
