/*
 * Combines a loaded flag and an active index into Visibility, and the parameter "inverse", in any
 * letter case, flips the result. The loaded flag wins: it shows the element, or hides it when
 * inverse is set. When not loaded, a positive index shows the element, while inverse shows it only
 * at index 0.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    public class MultiStateToVisibilityConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // 参数校验：确保传入两个值且第一个值为布尔型（是否已加载）
            if (values.Length < 2 || !(values[0] is bool isLoaded) || !(values[1] is int activeIndex))
            {
                // A wrong count or wrong types hide the element whatever the parameter is; this
                // includes unset values while bindings are still resolving.
                return Visibility.Collapsed;
            }

            // 取反标志：用于控制反向逻辑
            bool isInverse = parameter?.ToString()?.ToLower() == "inverse";

            // 已加载时优先处理可见性（取反逻辑保持一致）
            if (isLoaded)
            {
                return isInverse ? Visibility.Collapsed : Visibility.Visible;
            }

            // 未加载时根据索引判断（取反时条件反转）
            if (isInverse)
            {
                return activeIndex == 0 ? Visibility.Visible : Visibility.Collapsed;
            }
            else
            {
                // A negative index hides the element in both modes, so the two branches are not
                // exact opposites.
                return activeIndex > 0 ? Visibility.Visible : Visibility.Collapsed;
            }
        }


        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
