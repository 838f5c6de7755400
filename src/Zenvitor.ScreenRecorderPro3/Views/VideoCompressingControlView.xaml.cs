/*
 * A user control that reflects its view model's compression progress on the host window's taskbar
 * button. When DataContext changes, it detaches from the old view model and calls Clear on it,
 * then subscribes to the new one's PropertyChanged and Close. Progress changes set the taskbar
 * value out of 100. The bar is cleared when IsConverting turns false or when Close fires; Close
 * also collapses the control and runs StopConvertCommand.
 */
using System.Windows;
using System.Windows.Controls;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Microsoft.WindowsAPICodePack.Taskbar;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for VideoCompressingControlView.xaml
    /// </summary>
    public partial class VideoCompressingControlView : UserControl
    {
        /// <summary>
        /// TaskbarManager.Instance is a shared singleton, so every call here affects the taskbar
        /// button of whichever handle is passed.
        /// </summary>
        private TaskbarManager windowsTaskbar = TaskbarManager.Instance;

        /// <summary>
        /// Read from DataContext on every access, so it is null whenever DataContext holds another
        /// type.
        /// </summary>
        private VideoCompressingControlViewModel VM
        {
            get
            {
                return this.DataContext as VideoCompressingControlViewModel;
            }
        }

        public VideoCompressingControlView()
        {
            this.InitializeComponent();

            this.DataContextChanged += OnDataContextChanged;
        }

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var oldVM = e.OldValue as VideoCompressingControlViewModel;
            if (oldVM != null)
            {
                oldVM.PropertyChanged -= OnVMPropertyChanged;
                oldVM.Close -= OnVMClose;
                // Clear runs only after both handlers are detached, so nothing it raises reaches
                // this control.
                oldVM.Clear();
            }

            var newVM = e.NewValue as VideoCompressingControlViewModel;
            if (newVM != null)
            {
                newVM.PropertyChanged += OnVMPropertyChanged;
                newVM.Close += OnVMClose;
            }
        }

        private void OnVMClose()
        {
            this.Visibility = Visibility.Collapsed;
            // The null-conditional covers a DataContext that no longer holds a
            // VideoCompressingControlViewModel.
            this.VM?.StopConvertCommand.Execute(null);

            ClearTaskbarProgress();
        }

        private void OnVMPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            ControlExt.SafeInvokeCallback(this, () =>
             {
                 // Read when the callback runs, so it reflects the DataContext at that moment
                 // rather than the sender.
                 var vm = this.VM;
                 if (e.PropertyName == nameof(VideoCompressingControlViewModel.Progress))
                 {
                     // A zero handle means no host window is known, and the taskbar update is
                     // skipped.
                     if (vm.HostWindowHandle != System.IntPtr.Zero)
                     {
                         // If Progress is fractional, the int cast drops the fraction, so 42.9
                         // shows as 42 out of 100.
                         windowsTaskbar.SetProgressValue((int)vm.Progress, 100, vm.HostWindowHandle);
                     }
                 }
                 else if (e.PropertyName == nameof(VideoCompressingControlViewModel.IsConverting))
                 {
                     if (!vm.IsConverting)
                     {
                         ClearTaskbarProgress();
                     }
                 }
             });
        }

        private void ClearTaskbarProgress()
        {
            var vm = this.VM;
            if(vm != null && vm.HostWindowHandle != System.IntPtr.Zero)
            {
                // NoProgress removes the bar from the taskbar button instead of leaving it at its
                // last value.
                windowsTaskbar.SetProgressState(TaskbarProgressBarState.NoProgress, vm.HostWindowHandle);
            }
        }
    }
}
