/*
 * Code-behind for a merge screen where the user reorders video items in a list by press-and-drag,
 * imports video files dropped from the shell, deletes or replaces items through per-item buttons,
 * and starts export. A drag is a three-step mouse sequence. A preview left-button press on a list
 * item arms it and records the press point. The first later movement turns it into a drag, and
 * further movement moves a floating picture and an insertion mark. The left-button release calls
 * DragOrder and resets all drag state. The view model is taken from DataContext on Loaded, and
 * most handlers use it without a null check, so they rely on Loaded having run first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.Media.Editing.Model;
using Zenvitor.LightEditorPro.Helpers;
using DataFormats = System.Windows.DataFormats;
using DragEventArgs = System.Windows.DragEventArgs;
using Zenvitor.CommUtilities.Native;
using System.IO;
using Zenvitor.LightEditorPro.Models;
using GalaSoft.MvvmLight;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// VideoMergeView.xaml 的交互逻辑
    /// </summary>
    public partial class VideoMergeView : UserControl
    {
        /// <summary>
        /// Assigned only in VideoMergeView_Loaded; it stays null if the DataContext is not a
        /// VideoMergeViewModel.
        /// </summary>
        private VideoMergeViewModel vm;
        /// <summary>
        /// Pointer position relative to this control at the last left-button press; ListMouseMove
        /// compares against it to detect the first movement.
        /// </summary>
        private Point mouseDownPos;
        private Cursor cursorGrab;
        /// <summary>
        /// True only after a press that landed on a ListBoxItem; without it, mouse movement never
        /// starts a drag.
        /// </summary>
        private bool isDragPress = false;
        private bool capturingMouse = false;
        public VideoMergeView()
        {
            InitializeComponent();
            this.Loaded += VideoMergeView_Loaded;
        }

        private void VideoMergeView_Loaded(object sender, RoutedEventArgs e)
        {
            vm = this.DataContext as VideoMergeViewModel;
            // Builds the grab cursor from a packed image resource; it is shown during a press on
            // an item and while dragging.
            cursorGrab = CursorHelper.CreateCursor("pack://application:,,,/Zenvitor.LightEditorPro;component/Resources/Cursor/cursorGrab.png");
            // The add area and the player both accept shell file drops and share the same two
            // handlers.
            partAddBorder.DragEnter += Flie_DragEnter;
            partAddBorder.Drop += Flie_Drop;
            partPlayer.DragEnter += Flie_DragEnter;
            partPlayer.Drop += Flie_Drop;
        }

        /// <summary>
        /// Clears the armed press, hit-tests the drop point in the list, reads a VideoItem payload,
        /// finds the ListBoxItem under it, and returns early when that item is the dragged one.
        /// </summary>
        private void video_Drop(object sender, DragEventArgs e)
        {
            isDragPress = false;
            Console.WriteLine($"partListVideos_Drop:{isDragPress}");
            var mouseWindowPos = e.GetPosition(partListVideos);
            var hit = VisualTreeHelper.HitTest(partListVideos, mouseWindowPos);
            if (hit == null)
                return;
            var data = e.Data.GetData(typeof(VideoItem));
            if (!(data is VideoItem sourceItem))
            {
                return;
            }

            var btn = FindVisualParent<ListBoxItem>(hit.VisualHit);
            if (btn == null)
                return;

            var targetItem = btn.DataContext as VideoItem;
            if (targetItem == sourceItem)
                return;
        }

        /// <summary>
        /// Starts at obj itself and climbs VisualTreeHelper parents until one is a T, returning
        /// null at the root. For example, a hit on a TextBlock inside an item template climbs up to
        /// its ListBoxItem.
        /// </summary>
        public static T FindVisualParent<T>(DependencyObject obj) where T : class
        {
            while (obj != null)
            {
                if (obj is T)
                    return obj as T;

                obj = VisualTreeHelper.GetParent(obj);
            }
            return null;
        }

        /// <summary>
        /// Resets the drag state the same way as ListMouseLeftButtonUp, but without calling
        /// DragOrder.
        /// </summary>
        private void partListVideos_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            Console.WriteLine("partListVideos_PreviewMouseLeftButtonUp");
            isDragPress = false;
            vm.IsDraging = false;
            vm.DragItem = null;

            vm.SetDragMark(null, false);
            vm.SetDownMark(null);

            this.Cursor = Cursors.Arrow;
            if (capturingMouse)
            {
                this.ReleaseMouseCapture();
            }
        }

        /// <summary>
        /// As a preview override on the whole control, it sees presses before the list or its items
        /// handle them. The grab cursor appears immediately, even before any movement.
        /// </summary>
        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                mouseDownPos = e.GetPosition(this);
                Point mouseWindowPos = e.GetPosition(partListVideos);
                var hit = VisualTreeHelper.HitTest(partListVideos, mouseWindowPos);
                if (hit != null)
                {
                    ListBoxItem visualParent = FindVisualParent<ListBoxItem>(hit.VisualHit);
                    if (visualParent != null)
                    {
                        isDragPress = true;
                        this.Cursor = cursorGrab;
                    }
                }
            }
        }

        protected override void OnPreviewMouseMove(MouseEventArgs e)
        {
            base.OnPreviewMouseMove(e);
            ListMouseMove(e);
        }

        protected override void OnPreviewMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseLeftButtonUp(e);
            ListMouseLeftButtonUp(e);
        }

        /// <summary>
        /// Reached through OnPreviewMouseLeftButtonUp on every left release anywhere in this
        /// control, so DragOrder runs even when no drag took place. It runs before DragItem and the
        /// marks are reset.
        /// </summary>
        protected void ListMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            Console.WriteLine("partListVideos_PreviewMouseLeftButtonUp");
            isDragPress = false;
            vm.IsDraging = false;
            vm.DragOrder();
            vm.DragItem = null;

            vm.SetDragMark(null, false);
            vm.SetDownMark(null);
            this.Cursor = Cursors.Arrow;
        }

        protected void ListMouseMove(MouseEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                // Any difference from mouseDownPos, even one pixel, starts the drag. IsDraging is
                // set before the hit test, so the drag stays on even when the pointer is no longer
                // over an item.
                if (isDragPress && !vm.IsDraging)
                {
                    Point curMousedownPos = e.GetPosition(this);
                    if (curMousedownPos != mouseDownPos)
                    {
                        vm.IsDraging = true;
                        Point p = e.GetPosition(partListVideos);
                        var h = VisualTreeHelper.HitTest(partListVideos, p);
                        if (h == null)
                            return;
                        ListBoxItem t =
                            FindVisualParent<ListBoxItem>(h.VisualHit);
                        if (t == null)
                            return;
                        vm.SetDownMark(t.DataContext as VideoItem);
                    }
                }

                if (vm.IsDraging)
                {
                    var p = e.GetPosition(this);
                    this.Cursor = cursorGrab;
                    // Places the floating picture's left edge 65 units left of the pointer with
                    // its top at the pointer; a pointer at (200,100) puts it at (135,100).
                    Canvas.SetLeft(partDragingPic, p.X - 65);
                    Canvas.SetTop(partDragingPic, p.Y + 0);
                    Point mouseWindowPos = e.GetPosition(partListVideos);
                    var hit = VisualTreeHelper.HitTest(partListVideos, mouseWindowPos);
                    if (hit == null)
                    {
                        vm.SetDragMark(null, false);
                        return;
                    }

                    ListBoxItem btn =
                        FindVisualParent<ListBoxItem>(hit.VisualHit);
                    // An insertion mark is shown only over an item other than vm.DragItem; over
                    // empty space or the dragged item itself, the mark is cleared.
                    if (btn != null && vm.DragItem != null && btn.DataContext as VideoItem != vm.DragItem)
                    {
                        bool isBefore = false;
                        var pos = e.GetPosition(btn);
                        // The left half of the target means insert before it. With a width of 120,
                        // X = 59 gives before and X = 60 gives after.
                        if (pos.X < btn.ActualWidth / 2f)
                        {
                            isBefore = true;
                        }
                        vm.SetDragMark(btn.DataContext as VideoItem, isBefore);
                    }
                    else
                    {
                        vm.SetDragMark(null, false);
                    }
                }
            }
            else
            {
                // The move arrived with the left button up, for example after a release outside
                // the control, so the whole drag is abandoned without DragOrder.
                isDragPress = false;
                vm.IsDraging = false;
                vm.DragItem = null;
                vm.SetDragMark(null, false);
                vm.SetDownMark(null);
                this.Cursor = Cursors.Arrow;
            }
        }

        private void partDel_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Marking the tunnelling press handled stops it from reaching the button's own click
            // handling and the list item underneath, so the command runs here with the button's
            // item.
            e.Handled = true;
            vm?.DeleteCommand?.Execute((sender as Button).DataContext);
        }

        private void partReplace_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            e.Handled = true;
            vm?.ReplaceCommand?.Execute((sender as Button).DataContext);
        }

        private void Flie_DragEnter(object sender, System.Windows.DragEventArgs e)
        {
            // Check if able to process file being dragged in
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                // Only shell file drops get the Copy effect; other data shows the no-drop effect.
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
            // GetData returns null when no file list is present; the null becomes an empty array.
            // Extensions are lower-cased before the lookup, so "clip.MP4" is checked as ".mp4".
            string[] files = (string[])e.Data.GetData(DataFormats.FileDrop);
            List<string> validPaths = (files ?? new string[0]).ToList().Where(o =>
                OperateHelper.VideoFormats.Contains(System.IO.Path.GetExtension(o).ToLower())).ToList();
            OnFileDrop(validPaths);
        }

        private void OnFileDrop(List<string> validPaths)
        {
            // Any non-empty list of matching paths is passed to ImportFile; an empty list reports
            // a format failure instead.
            if (validPaths.Count > 0 && vm != null)
            {
                vm.ImportFile(validPaths);
            }
            else
            {
                vm.ImportFileFormatFail();
            }
        }

        private async void btnExport_Click(object sender, RoutedEventArgs e)
        {
            // Logs the export click before playback is touched.
            WpsBehaviorHelper.VideotoolsPageButton("click", page: "main", button: "export");

            // Playback is paused before the export checks, so export starts from a stopped player.
            if (vm.PlayerVM?.PlayerServer?.Playing == true)
            {
                vm.PlayerVM?.Pause();
            }
            // LimitExport gates the export; App.ShowLuka decides between opening the export-file
            // choice and running ExportCommand directly.
            if (vm.LimitExport())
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
        }
    }
}
