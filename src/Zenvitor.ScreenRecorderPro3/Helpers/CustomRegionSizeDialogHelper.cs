/*
 * Shows the custom region size dialog modally for a given view model and reports whether it closed
 * with a true result.
 */
using System.ComponentModel;

using MvvmDialogs;

using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class CustomRegionSizeDialogHelper
    {
        #region public methods

        public static bool Show(INotifyPropertyChanged ownerViewModel, CustomRegionSizeDialogViewModel vm)
        {
            bool? success = null;
            if (vm != null)
            {
                success = ViewModelLocator.DefaultDialogService.ShowDialog<CustomRegionSizeDialog>(ownerViewModel, vm);
                // Runs after the modal dialog returns, whatever result it gave.
                vm.Clear();
            }
            // A null vm or a null dialog result both give false, as does false.
            return success.HasValue && success.Value;
        }

        #endregion
    }
}
