/*
 * Shows the recording region selection window modally with the caller's view model. The nullable
 * dialog result is passed through unchanged, so callers can tell null from false.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.Views.Recording;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class RecRegionSelectWindowHelper
    {
        public static bool? Show(INotifyPropertyChanged ownerViewModel,RecRegionSelectViewModel vm)
        {
            bool? re = ViewModelLocator.DefaultDialogService.ShowDialog<RecRegionSelectWindow>(ownerViewModel, vm);
            return re;
        }
    }
}
