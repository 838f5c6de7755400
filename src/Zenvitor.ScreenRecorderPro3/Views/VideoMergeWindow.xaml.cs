/*
 * A dialog that starts a merge conversion as soon as it loads and mirrors the view model's
 * progress on the taskbar button. The view model is taken from the DataContext on Loaded, and its
 * events are attached before StartConvertCommand runs. Close hides the window, stops conversion
 * and clears the taskbar progress, which is also cleared when converting ends.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Microsoft.WindowsAPICodePack.Taskbar;
using System;
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// VideoMergeWindow.xaml 的交互逻辑
    /// </summary>
    public partial class VideoMergeWindow : Zenvitor.LightEditorPro.Windows.DialogOwnerWindow
    {
        /// <summary>
        /// This is set only on Loaded. If the DataContext is not a merge view model it stays null,
        /// and no handlers are attached and nothing starts.
        /// </summary>
        VideoMergeWindowViewModel vm;
        TaskbarManager windowsTaskbar = TaskbarManager.Instance;

        public VideoMergeWindow()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            vm = this.DataContext as VideoMergeWindowViewModel;
            if (vm != null)
            {
                // Subscribing before the start means no early progress or close event is missed.
                vm.PropertyChanged += OnVMPropertyChanged;
                vm.Close += OnVMClose;
                vm.StartConvertCommand.Execute(null);
            }
        }

        private void OnVMClose()
        {
            this.Visibility = Visibility.Collapsed;
            vm?.StopConvertCommand.Execute(null);
            ClearTaskbarProgress();
        }

        private void OnVMPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // The handlers use the vm captured on Loaded, not the current DataContext.
            this.SafeInvokeCallback(() =>
            {
                switch (e.PropertyName)
                {
                    case nameof(vm.Progress):
                        // A zero handle skips the update. Progress is shown as a whole number out
                        // of 100.
                        if (vm.HostWindowHandle != IntPtr.Zero)
                            windowsTaskbar.SetProgressValue((int)vm.Progress, 100, vm.HostWindowHandle);
                        break;

                    case nameof(vm.IsConverting):
                        if (!vm.IsConverting)
                            ClearTaskbarProgress();
                        break;
                }
            });

        }

        private void ClearTaskbarProgress()
        {
            // This is guarded the same way as the progress update.
            if (vm != null && vm.HostWindowHandle != IntPtr.Zero)
                windowsTaskbar.SetProgressState(TaskbarProgressBarState.NoProgress, vm.HostWindowHandle);
        }
    }
}
