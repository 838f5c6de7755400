/*
 * Shows the keyboard-display settings dialog modally with a new view model. The method returns
 * true only when the dialog result is true, and a null result counts as false.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers {
    static class KeyboardShowSettingDialogHelper {
        public static bool Show(INotifyPropertyChanged ownerViewModel) {
            var viewModel = new KeyboardShowSettingViewModel();

            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<KeyboardShowSettingDialog>(ownerViewModel, viewModel) ?? false;
            
            return re;
        }
    }
}
