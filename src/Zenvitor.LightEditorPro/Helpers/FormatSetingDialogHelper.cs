/*
 * Shows the format setting dialog using one shared view model from the locator and an owner chosen
 * by the caller; because that same instance is reused across openings, ReInit runs on it before
 * every show.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using MvvmDialogs;
using RecCloud.CustomControl.BaseDialogs;
using System.ComponentModel;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class FormatSetingDialogHelper
    {
        public static bool? Show(INotifyPropertyChanged ownerViewModel)
        {
            ViewModelLocator.Instance.FormatSetingDialogVM.ReInit();
            bool? isOk = false;
            Dialog.Invoke(() =>
            {
                isOk = ViewModelLocator.DefaultDialogService.ShowDialog<FormatSetingDialog>(
                ownerViewModel: ownerViewModel,
                viewModel: ViewModelLocator.Instance.FormatSetingDialogVM);
            },
            145);
            return isOk;
        }
    }
}
