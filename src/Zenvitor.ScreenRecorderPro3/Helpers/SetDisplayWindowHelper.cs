/*
 * Shows the display settings window modally with a new view model, marked as float-sourced only
 * when source is exactly "Float". The view model is cleared afterwards, and a null result is
 * returned as false.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers {
    static class SetDisplayWindowHelper {
        public static bool Show(INotifyPropertyChanged ownerViewModel, string source = "") {

            var viewModel = new SetDisplayViewModel();
            if (source == "Float") {
                viewModel.IsFloatSource = true;
            }

            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<SetDisplayWindow>(ownerViewModel, viewModel) ?? false;
            viewModel.Clear();
            return re;
        }
    }
}
