/*
 * Shows the VipRecCloudDialog modally over the given owner with a new view model. The dialog
 * result is discarded.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views.Trial;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class VipRecCloudDialogHelper
    {
        public static void Show(INotifyPropertyChanged ownerViewModal)
        {
            ViewModelLocator.DefaultDialogService.ShowDialog<VipRecCloudDialog>(ownerViewModal, new VipRecCloudDialogViewModel());
        }
    }
}
