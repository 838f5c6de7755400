/*
 * Opens the translation selection dialog for an AI subtitle view model by wrapping it in a new
 * TranslateSelectDialogViewModel owned by the main view model, and returns the dialog result,
 * which stays false unless the dialog service sets it.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using MvvmDialogs;
using RecCloud.CustomControl.BaseDialogs;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class TranslateSelectHelper
    {
        public static bool? Show(VideoAISubtitleViewModel subtitleVM)
        {
            var vm = new TranslateSelectDialogViewModel(subtitleVM);
            var owner = ViewModelLocator.Instance.Main;
            bool? isOk = false;
            Dialog.Invoke(() =>
            {
                isOk = ViewModelLocator.DefaultDialogService.ShowDialog<TranslateSelectDialog>(
                ownerViewModel: owner,
                viewModel: vm);
            },
            145);
            return isOk;
        }
    }
}
