/*
 * Shows the caller's more-upload view model in a modal ShowMoreUploadDialogNew. A null view model
 * shows nothing, and the dialog result is ignored.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.Views.Upload;

namespace Zenvitor.ScreenRecorderPro3.Helpers {
    static class ShowMoreUploadDialogHelper {
        public static void Show(INotifyPropertyChanged ownerViewModel, ShowMoreUploadDialogViewModel vm) {
            if (vm != null) {
                ViewModelLocator.DefaultDialogService.ShowDialog<ShowMoreUploadDialogNew>(ownerViewModel, vm);
            }
        }
    }
}
