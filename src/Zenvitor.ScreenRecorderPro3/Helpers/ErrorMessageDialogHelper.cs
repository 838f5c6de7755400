/*
 * Shows a modal error dialog, owned by the given view model, with msg as its text. The dialog's
 * result is discarded, so the caller only waits for the dialog to close.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using MvvmDialogs;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class ErrorMessageDialogHelper
    {
        public static void Show(INotifyPropertyChanged ownerViewModel, string msg)
        {
            ErrorMessageDialogViewModel VM = new ErrorMessageDialogViewModel();
            VM.MessageText = msg;

            ViewModelLocator.DefaultDialogService.ShowDialog<ErrorMessageHintDialog>(ownerViewModel, VM);

            return;
        }
    }
}
