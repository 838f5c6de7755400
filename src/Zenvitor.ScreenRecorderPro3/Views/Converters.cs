/*
 * Two one-way converters for the YouTube upload dialog pass a description or tag string through
 * unchanged. When the string equals the dialog's default placeholder text, they return an empty
 * string instead, so the placeholder never reaches the bound target.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// 当Tb_Desc(Popup描述)的内容不等于默认内容时，绑定内容显示Tb_Desc的内容，否则绑定""
    /// </summary>
    public class MetaDescNotDefaultConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var sourceStr =value as string;
            // Non-string values become null through as, and null is passed on unless it equals the
            // default text.
            return sourceStr != YouTubeUploadDialog.DefaultDescText ? sourceStr : "";
        }

        /// <summary>
        /// Binding back is not supported; null is returned for any input.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }

    /// <summary>
    /// 当Tb_Tag(Popup标签)的内容不等于默认内容时，绑定内容显示Tb_Tag的内容，否则绑定""
    /// </summary>
    class MetaTagNotDefaultConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var sourceStr = value as string;
            // Same test as the description converter, but against the tag placeholder.
            return sourceStr != YouTubeUploadDialog.DefaultTagText ? sourceStr : "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
