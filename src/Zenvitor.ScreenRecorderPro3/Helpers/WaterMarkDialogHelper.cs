/*
 * Shows the default watermark dialog modally with a view model built from the click source. That
 * view model is cleared after the dialog closes, and a null result returns false.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class WaterMarkDialogHelper
    {
        public static bool Show(INotifyPropertyChanged ownerViewModel, ClickWaterMarkSource source)
        {
            var viewModel = new WaterMarkDialogViewModel(source);

            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<WaterMarkDefaultDialog>(ownerViewModel, viewModel) ?? false;

            viewModel.Clear();

            return re;
        }
    }
}
