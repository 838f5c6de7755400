/*
 * Shows the TrialTipDialog modally with a new view model whose ShowTrial is the negation of
 * disableTrial. The dialog result is discarded.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class TrialTipDialogHelper
    {
        public static void Show(INotifyPropertyChanged ownerViewModal , bool disableTrial)
        {
            ViewModelLocator.DefaultDialogService.ShowDialog<TrialTipDialog>(ownerViewModal, new TrialTipDialogViewModel() { ShowTrial = !disableTrial });
        }
    }
}
