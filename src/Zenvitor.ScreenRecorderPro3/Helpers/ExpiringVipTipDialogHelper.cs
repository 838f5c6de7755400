/*
 * Shows the expiring VIP tip dialog modally with a new view model each time.
 */
namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    using System.ComponentModel;
    using MvvmDialogs;
    using Views;
    using ViewModels;
    internal static class ExpiringVipTipDialogHelper
    {
        #region public methods

        public static void Show(INotifyPropertyChanged ownerViewModal)
        {
            // The dialog result is discarded; callers cannot learn how the dialog was closed.
            ViewModelLocator.DefaultDialogService.ShowDialog<ExpiringVipTipDialog>(ownerViewModal, new ExpiringVipTipDialogViewMode());
        }

        #endregion
    }
}
