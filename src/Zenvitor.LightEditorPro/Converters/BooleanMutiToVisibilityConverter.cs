/*
 * Maps a pair of booleans from a multi-binding to Visibility, with the converter parameter
 * choosing which of five rules combines them. Each rule reads values[0] as a recording flag and
 * values[1] as a second flag, and yields Visible or Collapsed. An unknown parameter or fewer than
 * two values falls through to Visible. A value that is not a bool makes the cast throw; the empty
 * catch swallows it, and the result is also Visible. ConvertBack returns null.
 */
using System.Windows;
using System.Globalization;
using System;

namespace Zenvitor.LightEditorPro.Converters {
    class BooleanMutiToVisibilityConverter : System.Windows.Data.IMultiValueConverter {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture) {
            string parameterStr = parameter as string;
            try {
                if (parameterStr == "RecRecordingPaused") {
                    if (values.Length > 1) {
                        bool isRecording = (bool)values[0];
                        bool isRecordingPaused = (bool)values[1];
                        // Visible only while recording and not paused: true,false gives Visible,
                        // and true,true or false,false gives Collapsed.
                        return isRecording && !isRecordingPaused ? Visibility.Visible : Visibility.Collapsed;
                    }
                } else if (parameterStr == "ShowFloatWindow") {
                    if (values.Length > 1) {
                        bool isRecording = (bool)values[0];
                        bool isFloatWindowShow = (bool)values[1];
                        return isRecording && isFloatWindowShow ? Visibility.Visible : Visibility.Collapsed;
                    }
                } else if (parameterStr == "FloatWindowSettings") {
                    if (values.Length > 1) {
                        bool isRecording = (bool)values[0];
                        bool isFloatWindowShow = (bool)values[1];
                        // This is the exact complement of the ShowFloatWindow rule, so it is
                        // Collapsed only when both flags are true.
                        return !(isRecording && isFloatWindowShow) ? Visibility.Visible : Visibility.Collapsed;
                    }
                } else if (parameterStr == "ZoomUp") {
                    if (values.Length > 1) {
                        bool isRecording = (bool)values[0];
                        bool recordingIsMax = (bool)values[1];
                        return isRecording && recordingIsMax ? Visibility.Visible : Visibility.Collapsed;
                    }
                } else if (parameterStr == "ZoomRestore") {
                    if (values.Length > 1) {
                        bool isRecording = (bool)values[0];
                        bool recordingIsMax = (bool)values[1];
                        return isRecording && !recordingIsMax ? Visibility.Visible : Visibility.Collapsed;
                    }
                }
            } catch { }
            // Unmatched parameters, short arrays and failed casts all end here, so the bound
            // element stays shown by default.
            return Visibility.Visible;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture) {
            return null;
        }
    }
}
