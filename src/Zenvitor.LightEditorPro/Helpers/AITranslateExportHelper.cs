/*
 * Opens the AI translation export dialog as a modal child of the main view model and hands back
 * the export parameters that the dialog's view model holds afterwards.
 */
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using MvvmDialogs;
using RecCloud.CustomControl.BaseDialogs;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class AITranslateExportHelper
    {
        public static TranslateExportPara Show(TranslateInfo originTranslateInfo, TranslateInfo targetTranslateInfo, bool hasTranslateAudio, int exportType = 0)
        {
            var vm = new AITranslateExportViewModel(originTranslateInfo, targetTranslateInfo, hasTranslateAudio, exportType);
            var owner = ViewModelLocator.Instance.Main;
            bool? isOk = false;
            Dialog.Invoke(() =>
            {
                isOk = ViewModelLocator.DefaultDialogService.ShowDialog<AITranslateExportView>(
                ownerViewModel: owner,
                viewModel: vm);
            },
            20);
            // The result comes from the view model's ExportPara, not from the dialog result stored
            // in isOk.
            return vm.ExportPara;
        }
    }
}
