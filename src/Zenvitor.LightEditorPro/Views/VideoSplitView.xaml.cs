/*
 * Code-behind for a split screen whose timeline lives in the horizontal ScrollViewerTime. A time
 * in seconds maps to a horizontal pixel position by multiplying by
 * EditeOperate.Instance.FrameRate, and lbItems clicks map back by dividing. Slider, progress and
 * property-change events call AdjustHorizontalOffset so the playhead stays visible. The
 * isAutoFitting flag pauses that following while the user holds the mouse on the scroll viewer.
 * The view also imports the first dropped video file, pushes edited start and end times to the
 * view model, and moves a time tip with the pointer while the selected item is being stretched.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using GalaSoft.MvvmLight;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Threading;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// VideoSplitView.xaml 的交互逻辑
    /// </summary>
    public partial class VideoSplitView : UserControl
    {
        private VideoSplitViewModel vm;
        /// <summary>
        /// False only between mouse down and mouse up on ScrollViewerTime, so auto-scrolling during
        /// playback does not fight a manual scroll.
        /// </summary>
        private bool isAutoFitting = true;
        public VideoSplitView()
        {
            InitializeComponent();
            this.Loaded += VideoSplitView_Loaded;
        }

        private void VideoSplitView_Loaded(object sender, RoutedEventArgs e)
        {
            vm = this.DataContext as VideoSplitViewModel;
            vm.PropertyChanged += Vm_PropertyChanged;
            // The view model's ViewWidth is set to 2.5 times this control's width as measured at
            // load.
            vm.ViewWidth = this.ActualWidth * 2.5;

            partAddBorder.DragEnter += Flie_DragEnter;
            partAddBorder.Drop += Flie_Drop;
            partPlayer.DragEnter += Flie_DragEnter;
            partPlayer.Drop += Flie_Drop;
        }

        private void Vm_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only the property name "default" is handled; it scrolls the timeline back to time 0.
            var action = e.PropertyName;
            switch (action)
            {
                case "default":
                    AdjustHorizontalOffset(0);
                    break;
            }
        }

        private void ScrollViewerTime_MouseDown(object sender, MouseButtonEventArgs e)
        {
            isAutoFitting = false;
        }

        private void ScrollViewerTime_MouseUp(object sender, MouseButtonEventArgs e)
        {
            isAutoFitting = true;
        }

        /// <summary>
        /// This can fire before Loaded, so vm is fetched from DataContext if it is still null;
        /// later lines check vm before reaching vm.PlayerVM.
        /// </summary>
        private void partSlider_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            if (vm == null)
            {
                vm = this.DataContext as VideoSplitViewModel;
            }
            if (vm != null)
            {
                // Raising ProgressWidth on each slider change makes bindings on that property
                // re-read it.
                vm.RaisePropertyChanged("ProgressWidth");
                vm.SetCutEnabled();
            }
            if (vm != null && vm.PlayerVM.PlayerServer != null)
            {
                // During playback the timeline follows the playhead unless the user is holding the
                // scroll viewer.
                if (vm.PlayerVM.PlayerServer.Playing && isAutoFitting)
                {
                    AdjustHorizontalOffset();
                }
                else if (!vm.PlayerVM.PlayerServer.Playing && vm.Progress == 0)
                {
                    Task.Run(() =>
                    {
                        Thread.Sleep(320);
                        if (vm.PlayerVM.PlayerServer != null &&
                            !vm.PlayerVM.PlayerServer.Playing &&
                            vm.Progress == 0)
                        {
                            Application.Current.Dispatcher.Invoke(() =>
                            {
                                AdjustHorizontalOffset();
                            });
                        }
                    });
                }
            }
        }

        private void progressLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            AdjustHorizontalOffset();
        }

        private void progressLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            AdjustHorizontalOffset();
        }

        /// <summary>
        /// A time of -1 means the current vm.Progress. The scroll moves only when the target lies
        /// outside the visible range, and then puts it 15 units from the left edge, clamped at 0.
        /// With a factor of 10 and a time of 50 the target is 500; if 0 to 400 is visible, the view
        /// scrolls to 485.
        /// </summary>
        public void AdjustHorizontalOffset(double time = -1)
        {
            try
            {
                if (time == -1)
                {
                    time = vm.Progress;
                }
                double horizontalOffset = time * EditeOperate.Instance.FrameRate;

                var offsetStart = ScrollViewerTime.HorizontalOffset;
                var offsetEnd = offsetStart + ScrollViewerTime.ActualWidth;
                if (horizontalOffset >= offsetStart && horizontalOffset <= offsetEnd)
                {

                }
                else
                {
                    double tempOffset = horizontalOffset - 15;
                    tempOffset = tempOffset < 0 ? 0 : tempOffset;
                    ScrollViewerTime.ScrollToHorizontalOffset(tempOffset);
                }
            }
            catch (Exception)
            {
            }
        }

        private void Thumb_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            // The hover flag is set on every move over the thumb and cleared only by
            // Thumb_MouseLeave.
            vm.IsThumbMouseEnter = true;
        }

        private void Thumb_MouseLeave(object sender, MouseEventArgs e)
        {
            vm.IsThumbMouseEnter = false;
        }

        private void Flie_DragEnter(object sender, System.Windows.DragEventArgs e)
        {
            // Check if able to process file being dragged in
            if (e.Data.GetDataPresent(System.Windows.DataFormats.FileDrop))
            {
                e.Effects = System.Windows.DragDropEffects.Copy;
            }
            else
            {
                e.Effects = System.Windows.DragDropEffects.None;
            }

            e.Handled = true;
        }

        private void Flie_Drop(object sender, System.Windows.DragEventArgs e)
        {
            // Mark as handled so drop event is not continued for any reason
            // For example; MainWindow being a drop target, we don't want its drop event to fire if the drop occurs
            // on its childrend elements
            e.Handled = true;
            // Uses the same null handling and lower-cased extension filter as the merge screen.
            string[] files = (string[])e.Data.GetData(System.Windows.DataFormats.FileDrop);
            List<string> validPaths = (files ?? new string[0]).ToList().Where(o =>
                OperateHelper.VideoFormats.Contains(System.IO.Path.GetExtension(o).ToLower())).ToList();
            OnFileDrop(validPaths);
        }

        private void OnFileDrop(List<string> validPaths)
        {
            if (validPaths.Count > 0 && vm != null)
            {
                // Only the first valid path is imported; further dropped files are ignored.
                vm.ImportFile(validPaths[0]);
            }
            else
            {
                vm.ImportFileFormatFail();
            }
        }

        private async void btnExport_Click(object sender, RoutedEventArgs e)
        {
            
            WpsBehaviorHelper.VideotoolsPageButton("click", page: "main", button: "export");
            if (vm.PlayerVM?.PlayerServer?.Playing == true)
            {
                vm.PlayerVM?.Pause();
            }
            if (vm.LimitExport())
            {
                // With separate export on, ExportCommand runs without the App.ShowLuka choice and
                // without a null check on the command.
                if (!vm.IsSeparateExport)
                {
                    if (App.ShowLuka)
                    {
                        vm.IsChoosingExportFile = true;
                    }
                    else
                    {
                        vm.ExportCommand?.Execute(null);
                    }
                }
                else
                {
                    vm.ExportCommand.Execute(null);
                }
            }
        }

        private void partSlider_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            
        }

        private void partTrackSlider_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
        }

        private void partTrackSlider_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if(vm?.PlayerVM?.PlayerServer?.Playing == true)
            {
                // If playback is still running after the track slider is released, a pool thread
                // pauses it 100 ms later.
                Task.Run(() => { Thread.Sleep(100); vm?.PlayerVM?.Pause();  });
            }
        }

        private void btnTutorial_Click(object sender, RoutedEventArgs e)
        {
            // Opens the tutorial address through the shared Utils.OpenFile helper.
            CommUtilities.Native.Utils.OpenFile(Urls.TutorialUrl);
        }

        /// <summary>
        /// The start box commits on its crease button, on losing focus and on Enter; the end box
        /// has the same three triggers.
        /// </summary>
        private void tbStartTime_CreaseButtonClick(object sender, RoutedEventArgs e)
        {
            RefreshStartTextBox();
        }

        private void tbStartTime_LostFocus(object sender, RoutedEventArgs e)
        {
            RefreshStartTextBox();
        }

        private void tbStartTime_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.Return:
                    RefreshStartTextBox();
                    break;
            }
        }

        private void tbEndTime_CreaseButtonClick(object sender, RoutedEventArgs e)
        {
            RefreshEndTextBox();
        }

        private void tbEndTime_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.Return:
                    RefreshEndTextBox();
                    break;
            }
        }

        private void tbEndTime_LostFocus(object sender, RoutedEventArgs e)
        {
            RefreshEndTextBox();
        }

        private void RefreshStartTextBox()
        {
            // UpdateSource writes the box's current Value back to its bound source before
            // SetSelectItemTime is called.
            var exp = tbStartTime.GetBindingExpression(TimeSpanTextBoxBehaviour.ValueProperty);
            exp?.UpdateSource();
            vm.SetSelectItemTime();
        }

        private void RefreshEndTextBox()
        {
            var exp = tbEndTime.GetBindingExpression(TimeSpanTextBoxBehaviour.ValueProperty);
            exp?.UpdateSource();
            vm.SetSelectItemTime();
        }

        protected override void OnPreviewMouseMove(MouseEventArgs e)
        {
            base.OnPreviewMouseMove(e);
            // The tip follows the pointer only while the selected item is being stretched.
            if (vm != null && vm.SelectedItem != null && vm.SelectedItem.IsStretch)
            {
                var startValue = 0;
                // The tip's left position is clamped to between 0 and ActualWidth minus the tip
                // width plus 30. A width of 800 with a tip of 100 allows positions up to 730.
                var endValue = this.ActualWidth - partTimeTip.ActualWidth + 30;
                var pos = e.GetPosition(this);
                var leftMarginValue = pos.X;
                if (leftMarginValue < startValue)
                {
                    leftMarginValue = startValue;
                }
                else if (leftMarginValue > endValue)
                {
                    leftMarginValue = endValue;
                }
                partTimeTip.SetValue(Canvas.LeftProperty, leftMarginValue);
            }
        }

        private void lbItems_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var point = e.GetPosition(sender as ListBox);
             // This reverses the mapping used by AdjustHorizontalOffset: with a factor of 10, a
             // click at X = 300 seeks to 30 seconds.
             var time = point.X / EditeOperate.Instance.FrameRate;
            vm.SeekTo(time);
        }
    }
}
