/*
 * Opens the options dialog modally through the shared dialog service, owned by the given view
 * model, and turns its nullable result into a plain true or false.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.Views.Options;
using MvvmDialogs;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class OptionsDialogHelper
    {

        public static bool Show(INotifyPropertyChanged ownerViewModel)
        {
            var result = ViewModelLocator.DefaultDialogService.ShowDialog<OptionsDialog>(ownerViewModel, new OptionsDialogViewModel());
            // A dialog closed without a result, returning null, counts as false.
            return result.HasValue && result.Value;
        }

        /// <summary>
        /// Passing the view model in lets the caller prepare it beforehand and keep a reference to
        /// it after the dialog closes.
        /// </summary>
        public static bool Show(INotifyPropertyChanged ownerViewModel, OptionsDialogViewModel VM)
        {
            var result = ViewModelLocator.DefaultDialogService.ShowDialog<OptionsDialog>(ownerViewModel, VM);
            return result.HasValue && result.Value;
        }
    }
}
