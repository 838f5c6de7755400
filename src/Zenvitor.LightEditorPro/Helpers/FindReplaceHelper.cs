/*
 * Opens the find-replace dialog for an AI subtitle view model and returns the dialog service's
 * result, which starts as false.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using MvvmDialogs;
using RecCloud.CustomControl.BaseDialogs;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class FindReplaceHelper
    {
        public static bool? Show(VideoAISubtitleViewModel subtitleVM)
        {
            // The translation passed on is the subtitle view model's CurrentTranslate, read once
            // when the dialog view model is built.
            var vm = new FindReplaceDialogViewModel(subtitleVM, subtitleVM.CurrentTranslate);
            var owner = ViewModelLocator.Instance.Main;
            bool? isOk = false;
            Dialog.Invoke(() =>
            {
                isOk = ViewModelLocator.DefaultDialogService.ShowDialog<FindReplaceDialog>(
                ownerViewModel: owner,
                viewModel: vm);
            },
            20);
            return isOk;
        }
    }
}
