/*
 * Resizes a video item from one edge by dragging a thumb, and the thumb's HorizontalAlignment
 * picks which edge. A press records the item's width, left and right end and marks the item as
 * stretching. Each move turns the pointer offset from the press point into a new width and applies
 * it with SetDuration; when the left edge is dragged, the right end is passed as the anchor.
 * Release re-lays out all items with TrackHelper.Layout, clears the stretch flag and asks the view
 * model to refresh the item's track.
 */
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Infrastructure.Extension;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GuiLabs.Undo;
using Point = System.Windows.Point;

namespace Zenvitor.LightEditorPro.Adorners
{
    class TrackResizeThumb : System.Windows.Controls.Primitives.Thumb
    {


        private decimal frontDuration;
        private bool isResizing;
        private Transaction transaction = null;
        double oldleft = 0;
        double oldwidth = 0;
        double trackRight = 0;
        double deltaHorizontal = 0;
        public TrackResizeThumb() {
            this.DataContextChanged += ResizeThumb_DataContextChanged;
            this.Loaded += TrackResizeThumb_Loaded;
        }

        private void TrackResizeThumb_Loaded(object sender, RoutedEventArgs e) {
            // Requires a VideoSplitView ancestor, whose lbItems list gives the items and the
            // coordinate space for pointer positions.
            VideoSplitView view = this.FindVisualAncestorByType<VideoSplitView>();
            List = view.lbItems;
            VM = view.DataContext as VideoSplitViewModel;

        }

        private void ResizeThumb_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e) {

            this.PreviewMouseLeftButtonDown += MoveThumb_MouseDown;
            this.MouseMove += MoveThumb_MouseMove;
            this.MouseUp += MoveThumb_MouseUp;
            this.PreviewMouseDoubleClick += OnMouseDoubleClick;
        }

        private void OnMouseDoubleClick(object sender, MouseButtonEventArgs e) {

        }

        void MoveThumb_MouseDown(object sender, MouseButtonEventArgs e) {
            BeginResize(e);
            e.Handled = true;
        }

        void MoveThumb_MouseMove(object sender, MouseEventArgs e) {
            MouseDownResizing(e);
            e.Handled = true;
        }

        void MoveThumb_MouseUp(object sender, MouseButtonEventArgs e) {
            Resized();
            e.Handled = true;

        }
        void Resized() {
            // Layout runs over every item in the list, before IsStretch is cleared and before
            // RefreshTrack.
            TrackHelper.Layout(SourceItems);
            Segment.IsStretch = false;
            if (transaction != null) {
                transaction.Dispose();
                transaction = null;
            }
            IsResizing = false;
            VM.RefreshTrack(Segment);
            this.ReleaseMouseCapture();
        }

        public List<VideoItem> SourceItems
        {
            get { return List.Items.Cast<VideoItem>().ToList(); }
        }
        private ItemsControl List { get; set; }
        public VideoSplitViewModel VM { get; set; }

        void BeginResize(MouseEventArgs e) {
            deltaHorizontal = 0;
            IsResizing = true;
            oldleft = Segment.TrackLeft;
            oldwidth = Segment.TrackWidth;
            // trackRight stays fixed during the drag, so a left-edge resize keeps the right end in
            // place.
            trackRight = Segment.TrackLeft + Segment.TrackWidth;
            Segment.StretchTrackLeft = Segment.TrackLeft;
            Segment.IsStretch = true;
            MdPoint = e.GetPosition(List);
            this.CaptureMouse();
        }

        private bool IsResizing
        {
            get { return isResizing; }
            set { isResizing = value; }
        }

        Point MdPoint { get; set; }

        public VideoItem Segment
        {
            // The thumb's DataContext is expected to be an element whose own DataContext is the
            // VideoItem.
            get { return (DataContext as FrameworkElement).DataContext as VideoItem; }
        }
        void MouseDownResizing(MouseEventArgs e) {
            if (Mouse.LeftButton == MouseButtonState.Pressed) {
                if (!IsResizing)
                    return;
                PlayerService.SetPlaying(1);

                if (Segment != null) {
                    var pos = e.GetPosition(List);
                    deltaHorizontal = Math.Round(pos.X - MdPoint.X, 2);

                    // Right edge: the width grows with the offset. Example: with oldwidth 80, an
                    // offset of -100 is clamped to -79, giving width 1.
                    if (this.HorizontalAlignment == HorizontalAlignment.Right) {
                        if (deltaHorizontal < -oldwidth + 1) {
                            deltaHorizontal = -oldwidth + 1;
                        }
                        var w = TryUpdateClipOffset(oldwidth + deltaHorizontal);
                        Segment.SetDuration(w, -1, false);

                    }
                    else if (this.HorizontalAlignment == HorizontalAlignment.Left) {
                        // Left edge: the width shrinks as the offset grows, and SetDuration
                        // receives trackRight with true. Example: with oldwidth 80, an offset of
                        // 90 becomes 79, giving width 1.
                        if (deltaHorizontal > oldwidth) {
                            deltaHorizontal = oldwidth - 1;
                        }
                        var w = TryUpdateClipOffset(oldwidth - deltaHorizontal);
                        Segment.SetDuration(w, trackRight, true);
                    }
                }
            }
        }
        public double TempPosition { get; set; }
        void UpdatePointPosition(double position) {
            TempPosition = position;
        }
        /// <summary>
        /// Passes the width through unchanged, so both edges apply the clamped width as it is.
        /// </summary>
        double TryUpdateClipOffset(double width) {
            return width;
        }
    }
}
