/*
 * Code-behind for a subtitle editing view. It keeps a horizontal timeline scroll viewer following
 * a playhead position from the view model, and keeps the view model's track collection limited to
 * the subtitles inside the visible part of the timeline. It also handles list selection, text
 * edits, file drops and the record column count. The view model reference is taken from
 * DataContext in Loaded, and most handlers skip their work while it is still null. The
 * isAutoFitting flag decides whether the timeline follows the playhead or restores the view
 * model's stored offset.
 */
using Zenvitor.Infrastructure.Extension;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.Media.Editing.Model;
using GalaSoft.MvvmLight;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.Views
{ 
    /// <summary>
    /// VideoAISubtitleView.xaml 
    /// </summary>
    public partial class VideoAISubtitleView : UserControl
    {
        /// <summary>
        /// Null until Loaded runs; handlers that check it can safely fire before then.
        /// </summary>
        private VideoAISubtitleViewModel vm;
        public VideoAISubtitleView()
        {
            InitializeComponent();
            Ruler.ScrollViewer = ScrollViewerTime;
            this.Loaded += VideoAISubtitleView_Loaded;
            this.SizeChanged += VideoAISubtitleView_SizeChanged;
        }
        /// <summary>
        /// True while the timeline should follow the playhead; cleared while a mouse button is held
        /// on the timeline or when the ruler reports false.
        /// </summary>
        volatile bool isAutoFitting = true;

        private void VideoAISubtitleView_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (vm != null)
            {
                // Reassigning TrackZoom to its own value runs its setter again, so whatever that
                // setter derives can use the new minimum width.
                vm.MinViewBoxWidth = this.ActualWidth - 60;
                vm.TrackZoom = vm.TrackZoom;
            }
        }

        private void VideoAISubtitleView_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            vm = this.DataContext as VideoAISubtitleViewModel;
            vm.MinViewBoxWidth = this.ActualWidth - 60;
            vm.PropertyChanged += Vm_PropertyChanged;
            vm.HostControl = this;
            partAddBorder.DragEnter += Flie_DragEnter;
            partAddBorder.Drop += Flie_Drop;
            // While the ruler reports dragging, the timeline is scrolled so the playhead stays in
            // view.
            Ruler.PropertyChanged = s =>
            {
                if (s == "IsDraging")
                {
                    ScrollScrollViewerTime();
                }

            };

            Ruler.SetSetAutoFitting += setAutoFitting;

            // Runs here because a SizeChanged raised before Loaded would have found vm null and
            // done nothing.
            RefreshRecordColumns();
        }

        private void setAutoFitting(bool obj)
        {
            isAutoFitting = obj;
        }
        public void ScrollScrollViewerTime()
        {
            double position = vm.PointPosition;
            var scrollPos = ScrollViewerTime.HorizontalOffset;
            var size = ScrollViewerTime.ViewportWidth;
            // Converts the unscaled PointPosition into a pixel position on the zoomed timeline.
            // With TotalWidth 2000, ViewBoxWidth 1000 and PointPosition 600, the scale is 0.5 and
            // ptPos is 300. TotalWidth must be nonzero, because decimal division by zero throws.
            var current = Convert.ToDouble(Convert.ToDecimal(vm.ViewBoxWidth) / Convert.ToDecimal(vm.TotalWidth));
            var ptPos = position * current;
            
            // When ptPos falls outside the visible range checked by IsClampNeq, the view is
            // recentred on the playhead. With a viewport of 400 and ptPos 900, the offset becomes
            // 700.
            if (!ptPos.IsClampNeq(scrollPos, scrollPos + size))
            {
                var offsetValue = ptPos - size / 2;
                if (!double.IsNaN(offsetValue))
                {
                    if (isAutoFitting)
                    {
                          // Dispatcher.Invoke makes the scroll run on the UI thread.
                          Application.Current.Dispatcher.Invoke(() => ScrollViewerTime.ScrollToHorizontalOffset(offsetValue));
                    }
                }
            }
        }
        private void Vm_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                // SearchDefault changes are deliberately ignored.
                case nameof(vm.SearchDefault):
                    break;
                case nameof(vm.IsConverting):
                    btnStartConvert.IsEnabled = !vm.IsConverting;
                    break;
                case nameof(vm.LocationInfo):
                    this.ScrollToItem(vm.LocationInfo);
                    break;
                case nameof(vm.PointPosition):
                   ScrollScrollViewerTime();
                    break;
                // In auto-fit mode the current offset is kept if the playhead is visible;
                // otherwise the view recentres on it, and a NaN offset becomes 0. Outside auto-fit
                // mode the view model's stored HorizontalOffset is restored instead.
                case nameof(vm.ViewBoxWidth):
                case nameof(vm.HorizontalOffset):
                    var offset = 0.0;
                    if (isAutoFitting)
                    {
                        var scrollPos = ScrollViewerTime.HorizontalOffset;
                        var size = ScrollViewerTime.ViewportWidth;
                        var current = Convert.ToDouble(Convert.ToDecimal(vm.ViewBoxWidth) / Convert.ToDecimal(vm.TotalWidth));
                        var ptPos = vm.PointPosition * current;

                        if (!ptPos.IsClampNeq(scrollPos, scrollPos + size))
                        {
                            offset = ptPos - size / 2;
                            offset = double.IsNaN(offset) ? 0 : offset;
                        }
                        else
                        {
                            offset = scrollPos;
                        }
                    }

                    ScrollViewerTime.ScrollToHorizontalOffset(isAutoFitting ? offset : vm.HorizontalOffset);
                    break;

                case nameof(vm.TrackList):
                    RefreshTrackList();
                    break;
            }
        }

        private void Row_DoubleClick(object sender, MouseButtonEventArgs e)
        {
        }
        private void RecListbox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }
        private void btnSubtitleText_LostFocus(object sender, System.Windows.RoutedEventArgs e)
        {
        }


        /// <summary>
        /// Clicking a subtitle block plays it by passing the block's data item to PlayCommand.
        /// </summary>
        private void partBorder_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var border = sender as Border;
            vm.PlayCommand.Execute(border.DataContext);
        }

        private void Border_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var border = sender as Border;
            partSubtitleList.ScrollIntoView(border.DataContext as SubtitleInfo);
        }

        /// <summary>
        /// Multiplies progress by 1000 to match the scale of BeginTime and EndTime, and picks the
        /// first subtitle whose half-open range contains it. For progress 12.5 the value is 12500,
        /// so a subtitle from 12000 to 13000 matches, but one ending at 12500 does not. If nothing
        /// matches, the selection is left unchanged.
        /// </summary>
        public void ScrollToItem(double progress)
        {
            var list = vm.SubtitleList.ToList();
            var tempItem = list.Where(o => o.BeginTime <= progress * 1000 && o.EndTime > progress * 1000).FirstOrDefault();
            if (tempItem != null)
            {
                Application.Current.Dispatcher.Invoke(new Action(() =>
                {
                    // Clears every other selection so only the found subtitle stays selected.
                    vm.SubtitleList.Where(o => o.IsSelected).ToList().ForEach(o => { o.IsSelected = false; });
                    tempItem.IsSelected = true;
                    partSubtitleList.ScrollIntoView(tempItem);
                }));
            }
        }
        public void ScrollToItem(SubtitleInfo subtitleInfo)
        {
            if (subtitleInfo != null)
            {
                Application.Current.Dispatcher.Invoke(new Action(() =>
                {
                    partSubtitleList.ScrollIntoView(subtitleInfo);
                }));
            }
        }

        /// <summary>
        /// Writes the edited text back into its subtitle and refreshes the preview.
        /// </summary>
        private void btnSubtitleText_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (vm != null)
            {
                var txt = sender as TextBox;
                var sub = txt.DataContext as SubtitleInfo;
                sub.Text = txt.Text;
                vm.SetPreviewAss(true);
            }
        }

        #region drag
        /// <summary>
        /// Only file drops are accepted, and they are shown as a copy.
        /// </summary>
        private void Flie_DragEnter(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent(System.Windows.DataFormats.FileDrop))
            {
                e.Effects = DragDropEffects.Copy;
            }
            else
            {
                e.Effects = DragDropEffects.None;
            }

            e.Handled = true;
        }

        private void Flie_Drop(object sender, DragEventArgs e)
        {
            e.Handled = true;
            var files = (string[])e.Data.GetData(System.Windows.DataFormats.FileDrop);
            // Keeps only paths whose lowercased extension is in VideoFormats; a drop with no file
            // data gives an empty list.
            var validPaths = (files ?? new string[0]).ToList().Where(o => OperateHelper.VideoFormats.Contains(Path.GetExtension(o).ToLower())).ToList();
            OnFileDrop(validPaths);
        }

        private void OnFileDrop(List<string> validPaths)
        {
            // Only the first valid path is imported; an empty list reports a format failure.
            if (validPaths.Count > 0 && vm != null)
                vm.ImportFile(validPaths[0]);
            else
                vm.ImportFileFormatFail();
        }

        #endregion

        /// <summary>
        /// Set by MouseEnter and cleared by MouseLeave on subtitle text boxes; read by the delayed
        /// check in txtInput_LostFocus.
        /// </summary>
        SubtitleInfo hoveredSubtitleInfo = null;
        private bool hasChanged = false;
        /// <summary>
        /// 文本修改保存到缓存
        /// </summary>
        private void txtInput_LostFocus(object sender, RoutedEventArgs e)
        {
            var subtitleInfo = (sender as TextBox).DataContext as SubtitleInfo;
            // Waits 100 ms so the pointer events that come with the focus change can update
            // hoveredSubtitleInfo first. The edit is closed and saved only when the pointer is no
            // longer over this same subtitle.
            Task.Run(() =>
          {
              System.Threading.Thread.Sleep(100);
              Application.Current.Dispatcher.Invoke(new Action(() =>
              {
                  if (hoveredSubtitleInfo != subtitleInfo)
                  {
                          vm?.SetEditState(null);
                          vm?.SaveCurrentSubtitles();
                  }
              }));
          });
        }

        /// <summary>
        /// Each keystroke passes the edited subtitle to SetCacheAss.
        /// </summary>
        private void txtInpu_TextChanged(object sender, TextChangedEventArgs e)
        {
            hasChanged = true;
            var txt = (sender as TextBox).DataContext as SubtitleInfo;
            if (txt != null)
            {
                vm.SetCacheAss(txt);
            }
        }

        private void txtSubtitle_MouseEnter(object sender, MouseEventArgs e)
        {
            hoveredSubtitleInfo = (sender as TextBox).DataContext as SubtitleInfo;
        }

        private void txtInputSubtitle_MouseLeave(object sender, MouseEventArgs e)
        {
            hoveredSubtitleInfo = null;
        }

        /// <summary>
        /// Sends wheel scrolling to the outer scroll viewer instead of the inner list. Integer
        /// division turns a 120 notch into 40 units, and a positive (upward) delta scrolls up.
        /// </summary>
        private void partListStyles_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (sender is ListBox)
            {
                OuterScrollViewer.ScrollToVerticalOffset(OuterScrollViewer.VerticalOffset - e.Delta / 3);
                e.Handled = true;
            }
        }

        private void btnStartConvert_Click(object sender, RoutedEventArgs e)
        {
            vm.IsConverting = true;
            (sender as Button).IsEnabled = false;
        }
        /// <summary>
        /// Events whose Source is an ItemsControl are ignored, so only the timeline's own scrolling
        /// updates the stored offset and the visible track set.
        /// </summary>
        private void ScrollViewerTime_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (!(e.Source is ItemsControl) && vm != null)
            {
                vm.HorizontalOffset = ScrollViewerTime.HorizontalOffset;
                RefreshTrackList();
            }
        }
        /// <summary>
        /// Divides the visible pixel range by the zoom scale to get unscaled track units. With
        /// scale 0.5, offset 300 and viewport 400, the range is 600 to 1400. A subtitle is kept if
        /// it lies inside the range or spans either end, which includes one that covers the whole
        /// range.
        /// </summary>
        public void RefreshTrackList()
        {
            if (vm != null)
            {
                var current = Convert.ToDouble(Convert.ToDecimal(vm.ViewBoxWidth) / Convert.ToDecimal(vm.TotalWidth));
                var viewportStart = ScrollViewerTime.HorizontalOffset / current;
                var viewportEnd = viewportStart + ScrollViewerTime.ViewportWidth / current;
                var list = vm.SubtitleList.Where(o => {

                    return (o.TrackLeft >= viewportStart && o.TrackLeft + o.TrackWidth <= viewportEnd) ||
                        (o.TrackLeft <= viewportStart && o.TrackLeft + o.TrackWidth >= viewportStart) ||
                        (o.TrackLeft <= viewportEnd && o.TrackLeft + o.TrackWidth >= viewportEnd);

                }).ToList();

                // Mark and sweep: unmark everything, mark each visible subtitle and add any that
                // are missing, then remove the unmarked ones from the end so the indices stay
                // valid.
                foreach (var item in vm.TrackSubtitleInfos)
                {
                    item.HasDeal = false;
                }

                foreach (var item in list)
                {
                    item.HasDeal = true;
                    if (!vm.TrackSubtitleInfos.Contains(item))
                    {
                        vm.TrackSubtitleInfos.Add(item);
                    }
                }

                for (int i = vm.TrackSubtitleInfos.Count - 1; i >= 0; i--)
                {
                    if (!vm.TrackSubtitleInfos[i].HasDeal)
                        vm.TrackSubtitleInfos.RemoveAt(i);
                }
            }
        }
        /// <summary>
        /// Holding a mouse button on the timeline suspends following the playhead until the button
        /// is released.
        /// </summary>
        private void ScrollViewerTime_MouseDown(object sender, MouseButtonEventArgs e)
        {
            isAutoFitting = false;
        }

        private void ScrollViewerTime_MouseUp(object sender, MouseButtonEventArgs e)
        {
            isAutoFitting = true;
        }

        /// <summary>
        /// Delete is enabled only while at least one subtitle is selected, and the command is told
        /// to re-query it.
        /// </summary>
        private void partSubtitleList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (vm != null)
            {
                vm.CanDelete = partSubtitleList.SelectedItems.Count > 0;
                vm.DeleteSubtitleCommand.RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// When the slider gives up mouse capture at the end of a drag, the cache is updated once.
        /// </summary>
        private void sld_LostMouseCapture(object sender, MouseEventArgs e)
        {
            if (vm != null)
            {
                 vm.SetCacheAss(true);
            }
        }

        /// <summary>
        /// Moving focus to focusLabel takes focus away from an editing text box, so its LostFocus
        /// handling runs.
        /// </summary>
        private void historyPage_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            focusLabel.Focus();
        }

        /// <summary>
        /// Enter ends editing the same way, by moving focus away.
        /// </summary>
        private void txtInputName_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                focusLabel.Focus();
            }
        }

        private void partRecordBorder_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            RefreshRecordColumns();
        }
        /// <summary>
        /// Any exception while computing the columns is swallowed, and nothing happens while vm is
        /// null.
        /// </summary>
        public void RefreshRecordColumns()
        {
            try
            {
                if (vm != null)
                {
                    // Leaves 40 units of margin before fitting records.
                    var actualWidth = partRecordBorder.ActualWidth - 40;
                    var recordWidth = 448;
                    // Fits as many 448-wide records as the width allows, plus one more if each
                    // would still exceed 500. At 1100 wide: 1060 / 448 floors to 2, 1060 / 2 =
                    // 530, so 3 columns. At 1000 wide: 960 gives 2 at 480, so 2 columns. A width
                    // below one record makes columns 0 and the quotient infinite, which gives 1
                    // column.
                    var columns = Math.Floor(actualWidth / recordWidth);
                    var remainingWidth = actualWidth / columns;
                    if (remainingWidth > 500)
                    {
                        vm.RecordColumns = (int)columns + 1;
                    }
                    else
                    {
                        vm.RecordColumns = (int)columns;
                    }
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
