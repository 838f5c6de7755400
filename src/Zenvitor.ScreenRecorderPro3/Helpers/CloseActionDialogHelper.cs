/*
 * Shows the close-action dialog modally and copies the user's choices into AppSettings only when
 * it returns true. On cancel or a false result, settings are left untouched and false is returned.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using MvvmDialogs;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class CloseActionDialogHelper
    {
        public static bool Show(INotifyPropertyChanged ownerViewModel)
        {
            CloseActionDialogViewModel VM = new CloseActionDialogViewModel();
            var result = ViewModelLocator.DefaultDialogService.ShowDialog<CloseActionDialog>(ownerViewModel, VM);
            if (result.HasValue && result.Value)
            {
                // The dialog's flag is inverted here: checking it means exiting no longer asks for
                // confirmation.
                AppSettings.ExitConfirm = !VM.CloseNotConfirm;
                AppSettings.CloseToTray = VM.CloseToTray;
                return true;
            }
            return false;
        }
    }
}
