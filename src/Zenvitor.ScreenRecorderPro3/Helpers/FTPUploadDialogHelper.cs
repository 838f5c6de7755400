/*
 * Shows the FTP upload dialog modally and returns true only when its result is true. A false or
 * null result returns false.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using MvvmDialogs;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class FTPUploadDialogHelper
    {
        public static bool Show(INotifyPropertyChanged ownerViewModel)
        {
            FTPUploadDialogViewModel VM = new FTPUploadDialogViewModel();
            var result = ViewModelLocator.DefaultDialogService.ShowDialog<FTPUploadDialog>(ownerViewModel, VM);
            return result.HasValue && result.Value;
        }
    }
}
