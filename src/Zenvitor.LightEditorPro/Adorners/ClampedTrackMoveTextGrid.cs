/*
 * Lets the user drag a track item sideways between its neighbours without changing its width. A
 * left-button press records the item's starting left, its width and the pointer position relative
 * to the ancestor ListBox, then captures the mouse. Each move while the button is held measures
 * the pointer offset from that press point. It clamps the offset against the previous item's right
 * edge, or against the next item's left edge or the view model's total width, and applies the
 * result through SetTrackValue. Release clears the stretch flag and releases the mouse. List and
 * VM are set in Loaded, so a drag depends on Loaded having run first.
 */
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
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
    class ClampedTrackMoveTextGrid : Grid
    {


        private decimal frontDuration;
        private bool isResizing;
        private Transaction transaction = null;
        double oldleft = 0;
        double oldwidth = 0;
        double deltaHorizontal = 0;
        public ClampedTrackMoveTextGrid() {
            this.DataContextChanged += ClampedTrackMoveTextGrid_DataContextChanged;
            this.Loaded += ClampedTrackMoveTextGrid_Loaded;
        }

        private void ClampedTrackMoveTextGrid_Loaded(object sender, RoutedEventArgs e) {
            // The ListBox ancestor supplies the items that a drag is checked against and the
            // coordinate space for pointer positions. Its DataContext must be a
            // VideoAISubtitleViewModel for VM.TotalWidth to be readable during a drag.
            List = this.FindVisualAncestorByType<ListBox>();
            VM = List.DataContext as VideoAISubtitleViewModel;
        }

        private void ClampedTrackMoveTextGrid_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e) {

            this.PreviewMouseLeftButtonDown += MoveThumb_MouseDown;
            this.MouseMove += MoveThumb_MouseMove;
            this.MouseUp += MoveThumb_MouseUp;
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
            Segment.IsStretch = false;
            if (transaction != null) {
                transaction.Dispose();
                transaction = null;
            }
            IsResizing = false;
            this.ReleaseMouseCapture();
        }

        /// <summary>
        /// A fresh list is built on each read, and each drag step reads it for its neighbour
        /// search, so the search sees the items' current positions.
        /// </summary>
        public List<SubtitleInfo> SourceItems
        {
            get { return List.Items.Cast<SubtitleInfo>().ToList(); }
        }
        private ItemsControl List { get; set; }
        public VideoAISubtitleViewModel VM { get; set; }

        /// <summary>
        /// oldleft and oldwidth freeze the item's geometry at press time. Every later move is
        /// computed from them plus the total offset from MdPoint, not from the previous move, so
        /// rounding does not build up over a drag.
        /// </summary>
        void BeginResize(MouseEventArgs e) {
            deltaHorizontal = 0;
            IsResizing = true;
            oldleft = Segment.TrackLeft;
            oldwidth = Segment.TrackWidth;
            Segment.StretchTrackLeft = Segment.TrackLeft;
            MdPoint = e.GetPosition(List);
            this.CaptureMouse();
        }

        private bool IsResizing
        {
            get { return isResizing; }
            set { isResizing = value; }
        }

        Point MdPoint { get; set; }

        public TrackBaseItem Segment
        {
            get { return DataContext as TrackBaseItem; }
        }
        void MouseDownResizing(MouseEventArgs e) {
            if (Mouse.LeftButton == MouseButtonState.Pressed) {
                if (!IsResizing)
                    return;
                PlayerService.SetPlaying(1);

                if (Segment != null) {
                    var pos = e.GetPosition(List);
                    deltaHorizontal = Math.Round(pos.X - MdPoint.X, 2);

                    var totalWidth = VM.TotalWidth;

                    var previousleft = Segment.TrackLeft;

                    // Moving left: the nearest item whose left is strictly below the item's
                    // current left limits the move. Example: oldleft 100 and a previous item
                    // ending at 80; an offset of -40 gives 60, which is below 80, so the offset
                    // becomes -20 and the item lands at 80.
                    if (deltaHorizontal < 0) {
                        var pre = SourceItems.Where(p => p.TrackLeft < Segment.TrackLeft)
                          .OrderByDescending(p => p.TrackLeft).FirstOrDefault();
                        var pLeft = pre == null ? 0 : pre.TrackLeft + pre.TrackWidth;
                        if (oldleft + deltaHorizontal < pLeft) {
                            deltaHorizontal = pLeft - oldleft;
                        }
                        if (deltaHorizontal > oldwidth) {
                            deltaHorizontal = oldwidth - 1;
                        }
                        var x = oldleft + deltaHorizontal;
                        // The width stays at oldwidth, and only the left edge moves.
                        Segment.SetTrackValue(oldwidth, x, true);
                        UpdatePointPosition(previousleft + Segment.TrackLeft);

                    }
                    else {
                        if (deltaHorizontal < -oldwidth + 1) {
                            deltaHorizontal = -oldwidth + 1;
                        }
                        // Moving right: the nearest item whose left is strictly above the item's
                        // current left limits the right edge, or TotalWidth when there is none.
                        // Example: oldleft 100, oldwidth 50 and a next item at 200; an offset of
                        // 70 exceeds 200 - 150, so it becomes 50 and the right edge lands on 200.
                        var nex = SourceItems.Where(p => p.TrackLeft > Segment.TrackLeft)
                            .OrderBy(p => p.TrackLeft).FirstOrDefault();
                        var pRight = nex == null ? totalWidth : nex.TrackLeft;
                        if (deltaHorizontal > pRight - (oldleft + oldwidth)) {
                            deltaHorizontal = pRight - (oldleft + oldwidth);

                        }
                        var x = oldleft + deltaHorizontal;
                        Segment.SetTrackValue(oldwidth, x, true);
                        UpdatePointPosition(previousleft + Segment.TrackLeft + Segment.TrackWidth - 1);
                    }
                }
            }
        }
        public double TempPosition { get; set; }
        void UpdatePointPosition(double position) {
            TempPosition = position;
        }
        double TryUpdateClipOffset(double width) {
            return width;
        }
    }
}
