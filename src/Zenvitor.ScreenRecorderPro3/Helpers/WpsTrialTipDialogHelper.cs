/*
 * Shows the trial tip dialog modally with a fresh view model built from the content type and
 * position, and reports whether it closed with a true result.
 */
using System.ComponentModel;

using MvvmDialogs;

using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class WpsTrialTipDialogHelper
    {
        #region public methods

        public static bool Show(INotifyPropertyChanged ownerViewModal, WpsTrialTipDialogViewModel.ContentType type, string postition)
        {
            bool? result = ViewModelLocator.DefaultDialogService.ShowDialog<WpsTrialTipDialog>(
                ownerViewModal,
                new WpsTrialTipDialogViewModel
                {
                    Content = type,
                    Position = postition
                });
            // A null result, for example a dialog closed without setting one, counts as false.
            return result.HasValue && result.Value;
        }

        #endregion
    }
}
