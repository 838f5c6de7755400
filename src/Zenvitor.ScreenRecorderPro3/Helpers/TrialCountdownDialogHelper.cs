/*
 * Shows the trial countdown dialog modally, with the trial option shown unless the caller disables
 * it.
 */
using System.ComponentModel;

using MvvmDialogs;

using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class TrialCountdownDialogHelper
    {
        #region public methods

        public static bool? Show(INotifyPropertyChanged ownerViewModal, bool disableTrial = false)
        {
            // Unlike the other dialog helpers, this returns the raw nullable result, so callers
            // must handle null themselves.
            return ViewModelLocator.DefaultDialogService.ShowDialog<TrialCountdownDialog>(ownerViewModal, new TrialCountdownDialogViewModel { ShowTrial = !disableTrial });
        }

        #endregion
    }
}
