/*
 * Mirrors a view model's Progress value on the Windows taskbar button of the window given by
 * HostWindowHandle. When the data context changes, the PropertyChanged and Close subscriptions
 * move from the old view model to the new one. Progress changes are sent through
 * ControlExt.SafeInvokeCallback and shown as a value out of 100. On Close the control hides, runs
 * the stop command and clears the taskbar progress.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using log4net;
using Microsoft.WindowsAPICodePack.Taskbar;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for VideoRenewControl.xaml
    /// </summary>
    public partial class VideoRenewControl
    {
        TaskbarManager windowsTaskbar = TaskbarManager.Instance;
        /// <summary>
        /// Read on each use, so it follows the current data context; it is null when the context is
        /// another type.
        /// </summary>
        private VideoRenewControlViewModel VM => this.DataContext as VideoRenewControlViewModel;

        public VideoRenewControl()
        {
            InitializeComponent();
            this.DataContextChanged += OnDataContextChanged;
        }

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Unsubscribing keeps a replaced view model from updating this control.
            if (e.OldValue is VideoRenewControlViewModel oldVM)
            {
                oldVM.PropertyChanged -= OnVMPropertyChanged;
                oldVM.Close -= OnVMClose;
            }

            if (e.NewValue is VideoRenewControlViewModel newVM)
            {
                newVM.PropertyChanged += OnVMPropertyChanged;
                newVM.Close += OnVMClose;
            }
        }

        private void OnVMClose()
        {
            this.Visibility = Visibility.Hidden;
            VM?.StopCommand.Execute(null);

            ClearTaskbarProgress();
        }

        private void OnVMPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            ControlExt.SafeInvokeCallback(this, () =>
            {
                var vm = VM;

                if (e.PropertyName == "Progress")
                {
                    // Progress is truncated to int, e.g. 42.7 shows as 42 of 100; nothing is shown
                    // without a host window handle.
                    if (vm.HostWindowHandle != IntPtr.Zero)
                        windowsTaskbar.SetProgressValue((int)vm.Progress, 100, vm.HostWindowHandle);
                }
            });
        }

        private void ClearTaskbarProgress()
        {
            var vm = VM;
            if (vm != null && vm.HostWindowHandle != IntPtr.Zero)
                windowsTaskbar.SetProgressState(TaskbarProgressBarState.NoProgress, vm.HostWindowHandle);
        }

    }
}
