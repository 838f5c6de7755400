/*
 * Shows the subtitle export settings dialog for a view model supplied by the caller and owned by
 * the main view model, so the caller reads the chosen settings from its own instance and gets the
 * dialog result back.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using MvvmDialogs;
using RecCloud.CustomControl.BaseDialogs;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class SubtitleExportSettingsHelper
    {
        public static bool? Show(SubtitleExportSettingsViewModel settingsDialogViewModel)
        {
            var owner = ViewModelLocator.Instance.Main;
            bool? isOk = false;
            Dialog.Invoke(() =>
            {
                isOk = ViewModelLocator.DefaultDialogService.ShowDialog<SubtitleExportSettings>(
                ownerViewModel: owner,
                viewModel: settingsDialogViewModel);
            },
            145);
            return isOk;
        }
    }
}
