/*
 * Chooses the SVG icon for a message type. Error and Success each get their own icon, while Info,
 * Warning and any other enum value share the warning icon. The value is unboxed directly with no
 * exception handling, so a null or non-enum value throws from the cast.
 */
using Zenvitor.LightEditorPro.Helpers;
using System;
using System.Globalization;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class MessageTypeToImageConverter: IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var val = (MessageTypeEnum)value;

            switch (val)
            {
                case MessageTypeEnum.Info:
                    return ImageResFileHelper.GetSvgImage("messagewarning");
                case MessageTypeEnum.Warning:
                    return ImageResFileHelper.GetSvgImage("messagewarning");
                case MessageTypeEnum.Error:
                    return ImageResFileHelper.GetSvgImage("messageerror");
                case MessageTypeEnum.Success:
                    return ImageResFileHelper.GetSvgImage("messagesuccess");
                default:
                    break;
            }
            return ImageResFileHelper.GetSvgImage("messagewarning");
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }

     

    }
}
