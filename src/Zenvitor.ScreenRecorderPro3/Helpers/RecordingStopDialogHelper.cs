/*
 * Shows the recording stop settings dialog modally. A new view model is prepared from the caller's
 * source and the saved recorder time, and it is cleared once the dialog closes.
 */
using System;
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class RecordingStopDialogHelper
    {
        public static bool Show(INotifyPropertyChanged ownerViewModel, string source="") {

            var viewModel = new RecordingStopSettingDialogViewModel();
            if (source == "Float") {
                viewModel.IsFloatSource = true;
            }
            // AppSettings.RecorderTime is read as seconds; for example, 90 becomes 00:01:30.
            viewModel.RecorderTime = new TimeSpan(0,0, AppSettings.RecorderTime);

            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<RecordingStopSettingDialog>(ownerViewModel, viewModel) ?? false;

            viewModel.Clear();
             
            return re;
        }
    }
}
