/*
 * Shows the export settings dialog on a new view model owned by the main view model, calling the
 * dialog service directly rather than through Dialog.Invoke and discarding its result.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using MvvmDialogs;
using RecCloud.CustomControl.BaseDialogs;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class ExportSettingsHelper
    {
        public static void Show()
        {
            var vm = new ExportSettingsViewModel();

            var owner = ViewModelLocator.Instance.Main;

            ViewModelLocator.DefaultDialogService.ShowDialog<ExportSettings>(
                ownerViewModel: owner,
                viewModel: vm);
        }
    }
}
