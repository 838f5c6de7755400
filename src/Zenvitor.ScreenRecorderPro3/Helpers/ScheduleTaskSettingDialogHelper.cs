/*
 * Shows the settings dialog for one scheduled task modally, wrapping the given task view model in
 * a new dialog view model. The method returns true only on a true result.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class ScheduleTaskSettingDialogHelper
    {
        public static bool Show(INotifyPropertyChanged ownerViewModel, ScheduleTaskViewModel task)
        {
            var viewModel = new ScheduleTaskSettingDialogViewModel(task);

            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<ScheduleTaskSettingDialog>(ownerViewModel, viewModel) ?? false;
            
            return re;
        }
    }
}
