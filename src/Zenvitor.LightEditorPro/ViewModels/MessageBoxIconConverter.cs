/*
 * Converts a bound MessageBoxImage value into one of four SVG images. The images are loaded once
 * through ImageResFileHelper and shared by every converter instance. Conversion is one-way only.
 */
using Zenvitor.LightEditorPro.Helpers;
using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.ViewModels
{
    [ValueConversion(typeof(MessageBoxImage), typeof(System.Windows.Media.ImageSource))]
    public class MessageBoxIconConverter:IValueConverter
    {

        /// <summary>
        /// Static fields are loaded when the class is first used, not on each Convert call.
        /// </summary>
        private static ImageSource IconImageQuestion = ImageResFileHelper.GetSvgImage("infoQuestion");
        private static ImageSource IconImageInfo = ImageResFileHelper.GetSvgImage("infoTips");
        private static ImageSource IconImageWarning = ImageResFileHelper.GetSvgImage("infoAlert");
        private static ImageSource IconImageError = ImageResFileHelper.GetSvgImage("infoErro");

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A null value yields an empty nullable, so no image is shown.
            MessageBoxImage? messageBoxImage = (MessageBoxImage?)value;
            if (!messageBoxImage.HasValue)
            {
                return null;
            }
            // Enum aliases share values, so each case covers its whole alias group. None and any
            // unlisted value fall through to the info icon, so MessageBoxImage.None gives
            // IconImageInfo.
            switch (messageBoxImage)
            {
                case MessageBoxImage.Hand:    // == MessageBoxImage.Stop == MessageBoxImage.Error
                    return IconImageError;
                case MessageBoxImage.Question:
                    return IconImageQuestion;
                case MessageBoxImage.Exclamation: // == MessageBoxImage.Warning:
                    return IconImageWarning;

                case MessageBoxImage.Asterisk: // == MessageBoxImage.Information:
                default:
                    return IconImageInfo;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // There is no mapping from an image back to an enum value, so a two-way binding
            // receives null.
            return null;
        }

        
    }
}
