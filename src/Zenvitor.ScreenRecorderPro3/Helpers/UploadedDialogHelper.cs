/*
 * Shows the post-upload dialog modally with the video URL and local file path, and reports whether
 * it closed with a true result.
 */
using System.ComponentModel;

using MvvmDialogs;

using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class UploadedDialogHelper
    {
        #region public methods

        public static bool Show(INotifyPropertyChanged ownerViewModal, string videoUrl, string filePath)
        {
            var vm = new UploadedDialogViewModel
            {
                VideoViewUrl = videoUrl,
                LocalFilePath = filePath
            };
            bool? result = ViewModelLocator.DefaultDialogService.ShowDialog<UploadedDialog>(ownerViewModal, vm);
            // A null dialog result counts as false, the same as an explicit false.
            return result.HasValue && result.Value;
        }

        #endregion
    }
}
