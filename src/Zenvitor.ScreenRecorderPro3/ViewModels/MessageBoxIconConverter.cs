/*
 * Two WPF value converters for the message box view: one maps a MessageBoxImage to one of four SVG
 * images loaded once into static fields, and the other hides the icon when the value is None. Both
 * return null for anything that is not a MessageBoxImage, and neither converts back.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows;
using System.Windows.Media;

using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    [ValueConversion(typeof(MessageBoxImage), typeof(ImageSource))]
    public class MessageBoxIconConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The as-cast yields null for a null value or for a boxed value of another type, and
            // the binding then receives null.
            MessageBoxImage? icon = value as MessageBoxImage?;
            if (icon == null)
            {
                return null;
            }

            if (icon != null)
            {
                // Enum aliases share values, so Hand and Stop match Error and Exclamation matches
                // Warning, while Asterisk, Information and None all fall through to the info
                // image.
                switch (icon)
                {
                    case MessageBoxImage.Error:
                        return IconImageError;
                    case MessageBoxImage.Question:
                        return IconImageQuestion;
                    case MessageBoxImage.Warning:
                        return IconImageWarning;
                    default:
                        return IconImageInfo;
                }
            }

            return IconImageInfo;

        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }

        /// <summary>
        /// Static initializers run once for the type before its first use, so every converter
        /// instance shares these four images.
        /// </summary>
        static ImageSource IconImageQuestion = ImageResFileHelper.GetSvgImage("infoQuestion");
        static ImageSource IconImageInfo = ImageResFileHelper.GetSvgImage("infoTips");
        static ImageSource IconImageWarning = ImageResFileHelper.GetSvgImage("infoAlert");
        static ImageSource IconImageError = ImageResFileHelper.GetSvgImage("infoErro");

    }

    public class MessageBoxIconVisibleConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            MessageBoxImage? icon = value as MessageBoxImage?;
            if (icon == null)
            {
                return null;
            }

            // None hides the icon even though the image converter would still return the info
            // image for that value.
            if (icon != null && icon.Value == MessageBoxImage.None)
            {
                return Visibility.Collapsed;
            }

            return Visibility.Visible;

        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
