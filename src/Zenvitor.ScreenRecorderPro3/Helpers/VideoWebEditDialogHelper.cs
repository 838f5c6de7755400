/*
 * Shows the web-edit upload view model modally in the same VideoUploadWindow view that plain video
 * uploads use. A null view model shows nothing.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers {
    static class VideoWebEditDialogHelper {
        public static void Show(INotifyPropertyChanged ownerViewModel, VideoWebEditUploadViewModel vm) {
            if (vm != null) {
                ViewModelLocator.DefaultDialogService.ShowDialog<VideoUploadWindow>(ownerViewModel, vm);
            }
        }
    }
}
