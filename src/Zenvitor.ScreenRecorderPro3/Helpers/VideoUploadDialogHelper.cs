/*
 * Shows the video upload window modally with the caller's view model. A null view model shows
 * nothing, and the dialog result is ignored.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers {
    static class VideoUploadDialogHelper {
        public static void Show(INotifyPropertyChanged ownerViewModel, VideoUploadViewModel vm) {
            if (vm != null) {
                ViewModelLocator.DefaultDialogService.ShowDialog<VideoUploadWindow>(ownerViewModel, vm);
            }
        }
    }
}
