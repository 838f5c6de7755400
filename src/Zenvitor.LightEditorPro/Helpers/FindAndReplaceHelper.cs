/*
 * Opens the find-and-replace dialog for a video operation view model and a given translation,
 * owned by the main view model, and returns the dialog result, which stays false unless the dialog
 * service sets it.
 */
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using MvvmDialogs;
using RecCloud.CustomControl.BaseDialogs;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class FindAndReplaceHelper
    {
        public static bool? Show(VideoOperateViewModel subtitleVM, TranslateInfo translateInfo)
        {
            var vm = new FindAndReplaceDialogViewModel(subtitleVM, translateInfo);
            var owner = ViewModelLocator.Instance.Main;
            bool? isOk = false;
            Dialog.Invoke(() =>
            {
                isOk = ViewModelLocator.DefaultDialogService.ShowDialog<FindAndReplaceDialog>(
                ownerViewModel: owner,
                viewModel: vm);
            },
            20);
            return isOk;
        }
    }
}
