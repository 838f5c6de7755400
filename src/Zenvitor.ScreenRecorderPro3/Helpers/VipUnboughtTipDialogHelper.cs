/*
 * Shows the VIP not-bought tip dialog modally, with ShowTrial set to the inverse of disableTrial.
 */
using System.ComponentModel;

using MvvmDialogs;

using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class VipUnboughtTipDialogHelper
    {
        #region public methods

        public static void Show(INotifyPropertyChanged ownerViewModal, bool disableTrial)
        {
            // The inversion means disableTrial true hides the trial option; the dialog result is
            // discarded.
            ViewModelLocator.DefaultDialogService.ShowDialog<VipUnboughtTipDialog>(ownerViewModal, new VipUnboughtTipDialogViewModel { ShowTrial = !disableTrial });
        }

        #endregion
    }
}
