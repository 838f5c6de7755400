/*
 * Shows the About dialog through the shared dialog service, owned by the main view model.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using MvvmDialogs;
using RecCloud.CustomControl.BaseDialogs;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class AboutDialogDialogHelper
    {
        public static bool? Show()
        {
            var vm = new AboutDialogViewModel();
            var owner = ViewModelLocator.Instance.Main;
            bool? isOk = false;
            Dialog.Invoke(() =>
            {
                isOk = ViewModelLocator.DefaultDialogService.ShowDialog<AboutDialog>(
                    ownerViewModel: owner,
                    viewModel: vm);
            },
            145);

            // isOk starts as false and keeps that value unless the lambda given to Dialog.Invoke
            // assigns the dialog service's result.
            return isOk;
        }
    }
}
