/*
 * Shows the YouTube upload dialog modally for one file. The view model's Meta is always returned
 * through the out parameter, whatever the dialog result.
 */
using System.ComponentModel;
using Zenvitor.Net.Upload;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class YouTubeUploadDialogHelper
    {
        public static bool Show(INotifyPropertyChanged ownerViewModel, string filePath, out VideoMeta meta)
        {
            var viewModel = new YouTubeUploadDialogViewModel(filePath);

            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<YouTubeUploadDialog>(ownerViewModel, viewModel) ?? false;

            meta = viewModel.Meta; 

            return re;
        }
    }
}
