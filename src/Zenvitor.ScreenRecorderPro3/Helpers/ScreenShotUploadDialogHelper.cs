/*
 * Shows the screenshot upload dialog modally for one file. Only when the dialog result is true is
 * the view model's MetaData handed back through the out parameter.
 */
using Zenvitor.CommUtilities.Screenshot;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.Views.Upload;

namespace Zenvitor.ScreenRecorderPro3.Helpers {
    static class ScreenShotUploadDialogHelper {
        public static bool Show(INotifyPropertyChanged ownerViewModel, string filePath, out ImageInfo meta) {
            var viewModel = new ScreenShotUploadDialogViewModel() { FilePath = filePath };
            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<ScreenShotUploadDialog>(ownerViewModel, viewModel) ?? false;

            if (re) {
                meta = viewModel.MetaData;
            } else {
                // Any false or null dialog result leaves meta set to null.
                meta = null;
            }
            return re;
        }
    }
}
