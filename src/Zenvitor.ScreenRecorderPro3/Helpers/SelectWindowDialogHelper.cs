/*
 * Shows the select window dialog modally for a caller-supplied view model.
 */
using System.ComponentModel;
using MvvmDialogs;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class SelectWindowDialogHelper
    {
        #region public methods

        public static void Show(INotifyPropertyChanged ownerViewModel, SelectWindowDialogViewModel vm)
        {
            // The dialog result is discarded; the caller holds the same vm instance it passed in.
            ViewModelLocator.DefaultDialogService.ShowDialog<SelectWindowDialog>(ownerViewModel, vm);
        }

        #endregion
    }
}
