/*
 * Shows the auto-stop settings dialog modally with a new view model and clears that view model
 * after it closes. A null dialog result is treated as false.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class AutoStopDialogHelper
    {
        public static bool Show(INotifyPropertyChanged ownerViewModel)
        {
            var viewModel = new AutoStopSettingDialogViewModel();

            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<AutoStopSettingDialog>(ownerViewModel, viewModel) ?? false;

            viewModel.Clear();

            return re;
        }
    }
}
