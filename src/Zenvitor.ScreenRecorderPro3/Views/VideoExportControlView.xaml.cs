/*
 * Mirrors an export view model's progress on the Windows taskbar button and tears the view down
 * when the model raises Close. Each DataContext change moves the PropertyChanged and Close
 * subscriptions from the old model to the new one. Progress changes set the taskbar value out of
 * 100 for the host window, and the end of converting or a close clears it. A close also stops
 * conversion and, for uploads, records statistics, deletes the file after a delay and refreshes
 * the editor UI.
 */
using Zenvitor.CommUtilities.Services.RecCloud;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Microsoft.WindowsAPICodePack.Taskbar;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// VideoExportControlView.xaml 的交互逻辑
    /// </summary>
    public partial class VideoExportControlView : UserControl
    {
        /// <summary>
        /// A single taskbar manager both sets and clears progress on the host window.
        /// </summary>
        TaskbarManager windowsTaskbar = TaskbarManager.Instance;

        /// <summary>
        /// This is null when the DataContext is not an export view model, so the handlers use ?. or
        /// check for null first.
        /// </summary>
        private VideoExportControlViewModel VM => DataContext as VideoExportControlViewModel;

        public VideoExportControlView()
        {
            InitializeComponent();
            this.DataContextChanged += OnDataContextChanged;
        }

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Detaching from the old model stops a replaced model from driving this view.
            if (e.OldValue is VideoExportControlViewModel vm_old)
            {
                vm_old.PropertyChanged -= OnVMPropertyChanged;
                vm_old.Close -= OnVMClose;
            }
            if (e.NewValue is VideoExportControlViewModel vm_new)
            {
                vm_new.PropertyChanged += OnVMPropertyChanged;
                vm_new.Close += OnVMClose;
            }
        }

        private void btnStop_Click(object sender, RoutedEventArgs e)
        {
            VM?.StopConvertCommand.Execute(null);
        }

        private void btnView_Click(object sender, RoutedEventArgs e)
        {
            VM?.ViewFileCommand.Execute(null);
        }

        /// <summary>
        /// The control is hidden before conversion is stopped. The path is the file that is deleted
        /// after an upload.
        /// </summary>
        private void OnVMClose(string path)
        {
            this.Visibility = Visibility.Collapsed;
            VM?.StopConvertCommand.Execute(null);
            // Comparing with true treats a missing model as not an upload.
            if (VM?.IsUpload == true)
            {
                // Every statistic value is a string, and the success flag is "true" only when
                // ErrorCode equals ResultStatue.Success.
                BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>() {
                {"upload_file_time",VM?.Duration.ToString()},
                {"upload_file_size",VM?.Size.ToString()},
                {"upload_file_successful",VM.ErrorCode==ResultStatue.Success?"true":"false"},
                {"upload_to","after_editor_upload_to_reccloud"}
                });
                // The delete waits 8 seconds on a background task, so the caller's thread is not
                // blocked.
                Task.Factory.StartNew(() =>
                {
                    System.Threading.Thread.Sleep(8000);
                    FileDirectoryHelper.TryDelFile(path);
                });
                // The editor view model is updated through the application dispatcher.
                App.Current.Dispatcher.Invoke(() =>
                {
                    VM.EditWindowVM.IsEditShow = false;
                    VM.EditWindowVM.RefreashLeftVideoUI();
                });
            }
            ClearTaskbarProgress();
        }

        private void OnVMPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // The update is marshalled synchronously onto the dispatcher, and VM is read again
            // there because the DataContext may have changed in the meantime.
            App.Current.Dispatcher.Invoke(() =>
            {
                var vm = VM;
                if (vm == null)
                    return;
                switch (e.PropertyName)
                {
                    case nameof(VM.Progress):
                        // A zero handle means there is no host window to show progress on. The int
                        // cast drops any fraction, so 42.7 shows as 42 of 100.
                        if (vm.HostWindowHandle != IntPtr.Zero)
                            windowsTaskbar.SetProgressValue((int)vm.Progress, 100, vm.HostWindowHandle);
                        break;

                    case nameof(VM.IsConverting):
                        // Progress is cleared only when converting turns false.
                        if (!vm.IsConverting)
                            ClearTaskbarProgress();
                        break;
                }
            });
        }

        /// <summary>
        /// This does nothing when there is no model or host window handle.
        /// </summary>
        private void ClearTaskbarProgress()
        {
            var vm = VM;
            if (vm != null && vm.HostWindowHandle != IntPtr.Zero)
            {
                this.SafeInvokeCallback(() =>
                  windowsTaskbar.SetProgressState(TaskbarProgressBarState.NoProgress, vm.HostWindowHandle));
            }
        }

        private void BtnMin_Click(object sender, RoutedEventArgs e)
        {
            // Minimizing is handed to the editor window view model's command.
            VM.EditWindowVM.MinCommand.Execute(null);
        }
    }
}
