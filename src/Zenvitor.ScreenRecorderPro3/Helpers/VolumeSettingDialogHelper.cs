/*
 * Shows the volume settings dialog modally for one audio input, building its view model from that
 * input. The method returns true only when the dialog result is true.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.Utils.Record;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers {
    static  class VolumeSettingDialogHelper {
        public static bool Show(INotifyPropertyChanged ownerViewModel,enumAudioInput audioInput)
        {
            return ViewModelLocator.DefaultDialogService.ShowDialog<VolumeSettingDialog>(ownerViewModel, new VolumeSettingDialogViewModel(audioInput)) ?? false;
        }
    }
}
