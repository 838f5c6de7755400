/*
 * Shows the full-screen watermark dialog modally with the caller's view model, which this helper
 * does not clear. A false or null result returns false.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class WaterMarkFullScreenDialogHelper
    {
        public static bool Show(INotifyPropertyChanged ownerViewModel, WaterMarkFullScreenDialogViewModel VM)
        {
            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<WaterMarkFullScreenDialog>(ownerViewModel, VM) ?? false;

            return re;
        }
    }
}
