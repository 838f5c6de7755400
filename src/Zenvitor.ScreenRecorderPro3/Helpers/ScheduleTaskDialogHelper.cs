/*
 * Shows the scheduled task dialog modally with a new view model and clears that view model after
 * it closes. Both a false and a null result return false.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class ScheduleTaskDialogHelper
    {
        public static bool Show(INotifyPropertyChanged ownerViewModel)
        {
            var viewModel = new ScheduleTaskDialogViewModel();

            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<ScheduleTaskDialog>(ownerViewModel, viewModel) ?? false;

            viewModel.Clear();

            return re;
        }
    }
}
