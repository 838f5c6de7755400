/*
 * Shows an element only when a pause button's Visibility is not Visible and the transcript tab is
 * not selected.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    public class PauseButtonVisibilityConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // values[0] 暂停按钮的可见性
            // values[1] TabTranscript 是否选中
            if (values.Length != 2) return Visibility.Collapsed;

            // Any count other than two, or a non-Visibility or non-bool entry, collapses the
            // element.
            if (!(values[0] is Visibility pauseVisibility)) return Visibility.Collapsed;
            if (!(values[1] is bool isTranscriptTabSelected)) return Visibility.Collapsed;

            // 暂停按钮不可见 && 不在 TabTranscript
            bool isPauseButtonHidden = pauseVisibility != Visibility.Visible;
            bool notInTranscriptTab = !isTranscriptTabSelected;

            // 仅当暂停按钮不可见且不在 TabTranscript 中时才显示
            return isPauseButtonHidden && notInTranscriptTab
                ? Visibility.Visible
                : Visibility.Collapsed;
        }


        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
