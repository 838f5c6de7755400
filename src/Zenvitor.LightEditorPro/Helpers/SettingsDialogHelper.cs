/*
 * Opens the settings dialog on a new view model owned by the main view model and returns the
 * dialog service's result, which stays false unless the lambda given to Dialog.Invoke sets it.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using MvvmDialogs;
using RecCloud.CustomControl.BaseDialogs;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class SettingsDialogHelper
    {
        public static bool? Show()
        {
            var vm = new SettingsDialogViewModel();
            var owner = ViewModelLocator.Instance.Main;
            bool? isOk = false;
            Dialog.Invoke(() =>
            {
                isOk = ViewModelLocator.DefaultDialogService.ShowDialog<SettingsDialog>(
                ownerViewModel: owner,
                viewModel: vm);
            },
            145);
            return isOk;
            
        }
    }
}
