/*
 * Shows the rights limit dialog and reports whether the user chose to export, read from the view
 * model after the dialog closes.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using MvvmDialogs;
using RecCloud.CustomControl.BaseDialogs;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class LimitDialogHelper
    {
        public static bool Show(string source = "")       
        {
            var vm = new RightLimitDialogViewModel();
            // The free-use option is hidden while the main view's current function is conversion
            // or compression; elsewhere it is shown only when App.IsDll is false.
            if (ViewModelLocator.Instance.Main.CurrentFunction is VideoConvertViewModel || ViewModelLocator.Instance.Main.CurrentFunction is VideoCompressViewModel)
            {
                vm.ShowFreeUse = false;
            }
            else
            {
                vm.ShowFreeUse = !App.IsDll;
            }

            vm.IsExportSource = source;

            var owner = ViewModelLocator.Instance.Main;
            bool? isOk = false;
            Dialog.Invoke(() =>
            {
                isOk = ViewModelLocator.DefaultDialogService.ShowDialog<RightLimitDialog>(
                ownerViewModel: owner,
                viewModel: vm);

            },
            145);
            // The answer is the view model's IsExport flag, not the dialog result.
            return vm.IsExport;
        }
    }
}
