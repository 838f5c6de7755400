/*
 * Shows the text watermark input dialog modally over the owner view model and returns whether it
 * was confirmed.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers {
    static class TextWatermarkInputWindowHelper {
        public static bool Show(INotifyPropertyChanged ownerViewModel, TextWatermarkInputDialogViewModel twidvm) {
            
            // A null dialog result counts as false.
            return ViewModelLocator.DefaultDialogService.ShowDialog<TextWatermarkInputDialog>(ownerViewModel, twidvm) ?? false;
        }
    }
}
