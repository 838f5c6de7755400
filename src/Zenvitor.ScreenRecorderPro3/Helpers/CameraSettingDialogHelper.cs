/*
 * Shows the camera settings dialog modally with a view model supplied by the caller, who keeps
 * that view model. A null dialog result is returned as false.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class CameraSettingDialogHelper
    {
        public static bool Show(INotifyPropertyChanged ownerViewModel, CameraSettingDialogViewModel vm)
        {
            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<CameraSettingDialog>(ownerViewModel, vm) ?? false;

            return re;
        }
    }
}
