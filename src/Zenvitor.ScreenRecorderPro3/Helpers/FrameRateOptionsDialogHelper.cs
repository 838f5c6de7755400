/*
 * Shows the frame rate options dialog modally, owned by the given view model.
 */
using System.ComponentModel;
using MvvmDialogs;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class FrameRateOptionsDialogHelper
    {
        #region public methods

        public static void Show(INotifyPropertyChanged ownerViewModal)
        {
            // A new view model per call, so no dialog state carries over between openings; the
            // result is ignored.
            ViewModelLocator.DefaultDialogService.ShowDialog<FrameRateOptionsDialog>(ownerViewModal, new FrameRateOptionsDialogViewModel());
        }

        #endregion
    }
}
