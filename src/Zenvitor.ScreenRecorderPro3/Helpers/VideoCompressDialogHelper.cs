/*
 * Shows the video compression dialog modally for one file. The recording mode, frame rate, bitrate
 * and duration (default 0) are passed to its view model. A null or empty path shows nothing.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers {
    static class VideoCompressDialogHelper {
        public static void Show(INotifyPropertyChanged ownerViewModel, string filePath, int recMode, int fps, int bitrate, long duration = 0) {
            if (!string.IsNullOrEmpty(filePath)) {
                ViewModelLocator.DefaultDialogService.ShowDialog<VideoCompressDialog>(ownerViewModel, new VideoCompressDialogViewModel(filePath, recMode, fps, bitrate, duration));
            }
        }
    }
}
