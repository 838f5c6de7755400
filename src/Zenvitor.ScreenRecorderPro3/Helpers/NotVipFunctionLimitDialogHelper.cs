/*
 * Shows a feature-limit notice for the given owner view model, either through
 * Account.CommUtilitiesLimit or as a modal NotVipFunctionLimitDialog, depending on
 * AppSettings.PackageType.
 */
using System.ComponentModel;

using MvvmDialogs;

using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class NotVipFunctionLimitDialogHelper
    {
        public static void Show(INotifyPropertyChanged ownerViewModal, bool isEvaluateShow = false)
        {
            // Package type "2" skips the dialog and calls Account.CommUtilitiesLimit instead, so
            // isEvaluateShow is ignored there.
            if (AppSettings.PackageType == "2")
            {
                Account.CommUtilitiesLimit();
            }
            else
            {
                // The ShowDialog result is discarded, so callers cannot tell how the dialog was
                // closed; isEvaluateShow only reaches the new view model.
                ViewModelLocator.DefaultDialogService.ShowDialog<NotVipFunctionLimitDialog>(ownerViewModal, new NotVipFunctionLimitDialogViewModel(isEvaluateShow));
            }
        }
    }
}
