/*
 * Shows the auto-cut settings dialog modally with a new view model and clears that view model
 * after the dialog closes. A null dialog result counts as false.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class AutoCutDialogHelper
    {
        public static bool Show(INotifyPropertyChanged ownerViewModel)
        {
            var viewModel = new AutoCutSettingDialogViewModel();

            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<AutoCutSettingDialog>(ownerViewModel, viewModel) ?? false;

            viewModel.Clear();

            return re;
        }
    }
}
