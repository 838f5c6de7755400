/*
 * Shows the VIP expired tip dialog modally, with ShowTrial set to the inverse of disableTrial.
 */
using System.ComponentModel;

using MvvmDialogs;

using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class VipExpiredTipDialogHelper
    {
        #region public methods

        public static void Show(INotifyPropertyChanged ownerViewModal, bool disableTrial)
        {
            // The inversion means disableTrial true hides the trial option; the dialog result is
            // discarded.
            ViewModelLocator.DefaultDialogService.ShowDialog<VipExpiredTipDialog>(ownerViewModal, new VipExpiredTipDialogViewModel { ShowTrial = !disableTrial });
        }

        #endregion
    }
}
