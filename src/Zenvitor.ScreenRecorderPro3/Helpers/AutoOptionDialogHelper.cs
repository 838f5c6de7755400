/*
 * Shows a modal dialog whose new view model is built from a task-completed action and a callback.
 * The view model is cleared once the dialog closes, and the method returns true only when the
 * dialog result is true.
 */
using static Zenvitor.ScreenRecorderPro3.Models.ScheduleTask;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using System;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers {
    static class AutoOptionDialogHelper {
        public static bool Show(INotifyPropertyChanged ownerViewModel, TaskCompletedAction option, Action action) {
            var viewModel = new AutoOptionViewModel(option, action);

            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<AutoOptionDialog>(ownerViewModel, viewModel) ?? false;

            viewModel.Clear();

            return re;
        }
    }
}
