/*
 * Opens the upload progress dialog non-modally for an upload, so the call returns while the dialog
 * stays open. A null upload opens nothing.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class UploadingProgressDialogHelper
    {
        public static void Show(INotifyPropertyChanged ownerViewModel, IUpload upload)
        {
            if (upload != null)
            {
                ViewModelLocator.DefaultDialogService.Show<UploadingProgressDialog>(ownerViewModel, new UploadingProgressDialogViewModel(upload));
            }
        }
    }
}
