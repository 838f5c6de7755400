/*
 * Opens RecRegionWindow non-modally, using the main view model's RecRegin as its view model, and
 * returns the window for the caller to manage.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using MvvmDialogs;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class RecRegionDialogHelper
    {

        public static IWindow Show(INotifyPropertyChanged ownerViewModel)
        {
            return ViewModelLocator.DefaultDialogService.Show<RecRegionWindow>(ViewModelLocator.Instance.Main.RecRegin);
        }
    }
}
