/*
 * Opens AboutDialog modally through the shared dialog service, owned by the given view model, with
 * a fresh AboutDialogViewModel on each call.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using MvvmDialogs;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class AboutDialogHelper
    {

        public static void Show(INotifyPropertyChanged ownerViewModal)
        {
            ViewModelLocator.DefaultDialogService.ShowDialog<AboutDialog>(ownerViewModal, new AboutDialogViewModel());
        }
    }
}
