/*
 * Shows the compression settings dialog for a view model that the caller builds and keeps, so the
 * caller can read the chosen settings from that same instance after the dialog returns.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using MvvmDialogs;
using RecCloud.CustomControl.BaseDialogs;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class CompressParaSettingDialogHelper
    {
        public static bool? Show(CompressParaSettingViewModel compressParaSettingViewModel)
        {
            // The main view model owns the dialog.
            var owner = ViewModelLocator.Instance.Main;
            bool? isOk = false;
            Dialog.Invoke(() =>
            {
                isOk = ViewModelLocator.DefaultDialogService.ShowDialog<CompressParaSettingDialog>(
                ownerViewModel: owner,
                viewModel: compressParaSettingViewModel);
            },
            145);
            return isOk;
        }
    }
}
