/*
 * Drags a subtitle along its track and snaps it into free space. On press, the item's starting
 * rectangle and begin/end times are stored, and refleshValidRects collects the spaces the item may
 * occupy. Each move offsets the starting rectangle by the pointer distance from the press point.
 * adjustDragingRect then places the item in a fitting space and records the resulting times. On
 * release, a drag of more than one unit passes the start and end times to the view model's
 * UniformAdjust. CanJumpMove chooses between every wide-enough gap on the track and only the gap
 * between the item's direct neighbours.
 */
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using Zenvitor.LightEditorPro.Infrastructure.Extension;
using Zenvitor.LightEditorPro.ViewModels;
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
    class TrackMoveTextGrid : Grid
    {

        /// <summary>
        /// The value is read only when a press rebuilds the free spaces, so a change during a drag
        /// takes effect on the next press.
        /// </summary>
        public static readonly DependencyProperty CanJumpMoveProperty =
            DependencyProperty.Register("CanJumpMove", typeof(bool), typeof(TrackMoveTextGrid),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));

        public bool CanJumpMove
        {
            get { return (bool)GetValue(CanJumpMoveProperty); }
            set { SetValue(CanJumpMoveProperty, value); }
        }

        /// <summary>
        /// Null until Loaded finds a ListBox whose DataContext is a VideoAISubtitleViewModel; until
        /// then refleshValidRects adds no free spaces.
        /// </summary>
        private List<SubtitleInfo> sourceItems
        {
            get
            {
                return sourceVM?.SubtitleList;
            }
        }

        private ItemsControl sourceList { get; set; }
        private VideoAISubtitleViewModel sourceVM { get; set; }

        private Transaction transaction = null;
        List<Rect> rects;
        private bool isResizing;
        double deltaHorizontal = 0;
        Rect startMovingrect = new Rect();
        /// <summary>
        /// These hold the begin and end times at press and after the latest placement. endTrackTime
        /// is reset on each press and written by adjustDragingRect.
        /// </summary>
        Tuple<long, long> startTrackTime = new Tuple<long, long>(0, 0);
        Tuple<long, long> endTrackTime = new Tuple<long, long>(0, 0);
        public TrackMoveTextGrid() {
            rects = new List<Rect>();
            this.DataContextChanged += dataContextChanged;
            this.Loaded += loaded;
        }
        private void loaded(object sender, RoutedEventArgs e) {
            sourceList = this.FindVisualAncestorByType<ListBox>();
            if (sourceList != null) {
                sourceVM = sourceList.DataContext as VideoAISubtitleViewModel;
            }
        }

        /// <summary>
        /// Handlers are detached and attached again on every data context change, so a context
        /// switched twice still subscribes each handler once.
        /// </summary>
        private void dataContextChanged(object sender, DependencyPropertyChangedEventArgs e) {

            this.PreviewMouseLeftButtonDown -= Move_MouseDown;
            this.MouseMove -= Move_MouseMove;
            this.MouseUp -= Move_MouseUp;
            this.PreviewMouseLeftButtonDown += Move_MouseDown;
            this.MouseMove += Move_MouseMove;
            this.MouseUp += Move_MouseUp;
        }

        private void OnMouseDoubleClick(object sender, MouseButtonEventArgs e) {

        }

        void Move_MouseDown(object sender, MouseButtonEventArgs e) {
            BeginResize(e);
            e.Handled = true;
        }

        void Move_MouseMove(object sender, MouseEventArgs e) {
            MouseDownResizing(e);
            e.Handled = true;
        }

        void Move_MouseUp(object sender, MouseButtonEventArgs e) {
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
            // deltaHorizontal is the raw pointer offset, not the snapped shift. The view model is
            // therefore notified whenever the pointer moved more than one unit, even if snapping
            // left the item in place.
            if (Math.Abs(deltaHorizontal) > 1) {
                sourceVM.UniformAdjust(startTrackTime, endTrackTime);
                sourceVM.SetPreviewAss(false);
                deltaHorizontal = 0;
            }
            this.ReleaseMouseCapture();
        }

        void BeginResize(MouseEventArgs e) {
            deltaHorizontal = 0;
            IsResizing = true;
            Segment.StretchTrackLeft = Segment.TrackLeft;
            // The height of 20 matches trackHeight in refleshValidRects, and both rectangles start
            // at y 0, so Rect.Contains in adjustDragingRect in effect compares only horizontal
            // extents.
            startMovingrect = new Rect(new Point(Segment.TrackLeft, 0), new Size(Segment.TrackWidth, 20));
            startTrackTime = new Tuple<long, long>(Segment.BeginTime, Segment.EndTime);
            endTrackTime = new Tuple<long, long>(0, 0);
            // Free spaces are computed once per press from the positions at that moment and stay
            // fixed for the whole drag.
            refleshValidRects();
            MdPoint = e.GetPosition(sourceList);
            this.CaptureMouse();
        }

        private bool IsResizing
        {
            get { return isResizing; }
            set { isResizing = value; }
        }

        Point MdPoint { get; set; }

        public SubtitleInfo Segment
        {
            get { return DataContext as SubtitleInfo; }
        }
        void MouseDownResizing(MouseEventArgs e) {
            if (sourceList == null) {
                return;
            }
            if (Mouse.LeftButton == MouseButtonState.Pressed) {
                if (!IsResizing)
                    return;
                PlayerService.SetPlaying(1);

                if (Segment != null) {
                    var pos = e.GetPosition(sourceList);
                    // Offsets under one unit are ignored and leave deltaHorizontal at its last
                    // value.
                    if (Math.Abs(pos.X - MdPoint.X) < 1) {
                        return;
                    }
                    Segment.IsStretch = true;
                    deltaHorizontal = Math.Round(pos.X - MdPoint.X, 2);
                    Console.WriteLine($"deltaHorizontal***************{deltaHorizontal}");
                    Rect newmoverect = Rect.Offset(startMovingrect, deltaHorizontal, 0);
                    adjustDragingRect(newmoverect);
                }
            }
        }
        public double TempPosition { get; set; }
        void UpdatePointPosition(double position) {
            TempPosition = position;
        }
        /// <summary>
        /// 刷新空位
        /// </summary>
        void refleshValidRects() {
            if (rects == null) {
                rects = new List<Rect>();
            }
            else {
                rects.Clear();
            }

            if (sourceItems == null) {
                return;
            }
            var trackHeight = 20d;
            //临时移动位置不计算在条件内
            var cur = this.Segment;
            var items = this.sourceItems;
            var totalWidth = sourceVM.TotalWidth;

            // Example: the current item is 30 wide, the other items sit at left 0 width 50 and
            // left 120 width 40, and TotalWidth is 300. The gap from 0 to 0 is skipped, the gap
            // from 50 to 120 is 70 wide and kept, and the trailing space from 160 to 300 is added
            // without a width check.
            if (CanJumpMove) {
                var others = items.Where(p => p != cur)
                   .OrderBy(p => p.TrackLeft).ToList();
                double lastRight = 0d;
                for (int i = 0; i < others.Count; i++) {
                    try {
                        // Items with a negative left or zero width are not treated as obstacles
                        // and do not advance lastRight. An exception while handling an item skips
                        // that item in the same way.
                        if (others[i].TrackLeft < 0 || others[i].TrackWidth == 0)
                            continue;
                        var gap = others[i].TrackLeft - lastRight;
                        if (gap > 0 && gap >= cur.TrackWidth) {
                            rects.Add(new Rect(new Point(lastRight, 0), new Size(others[i].TrackLeft - lastRight, trackHeight)));
                        }
                        lastRight = others[i].TrackLeft + others[i].TrackWidth;
                    }
                    catch (Exception) {
                        //声音长度或位置错误
                    }

                }
                rects.Add(new Rect(new Point(lastRight, 0), new Size(totalWidth - lastRight, trackHeight)));
            }
            else {
                // Without jumping, the only space allowed lies between the nearest item at or
                // before the current left and the nearest item at or after it. When these touch or
                // overlap, no space is added and the item cannot move.
                var previous = items.Where(p => p != cur && p.TrackLeft <= cur.TrackLeft)
                 .OrderByDescending(p => p.TrackLeft).FirstOrDefault();
                var pLeft = previous == null ? 0 : previous.TrackLeft + previous.TrackWidth;

                var next = items.Where(p => p != cur && p.TrackLeft >= cur.TrackLeft)
                    .OrderBy(p => p.TrackLeft).FirstOrDefault();
                var pRight = next == null ? totalWidth : next.TrackLeft;

                if ((pRight - pLeft) > 0) {
                    rects.Add(new Rect(new Point(pLeft, 0), new Size(pRight - pLeft, trackHeight)));
                }
            }
        }

        /// <summary>
        /// 依据有效空位调整移动矩形的位置，如果没有空位完全包含当前矩形，选择宽度足够且距离最近的空位
        /// </summary>
        /// <param name="moverect"></param>
        void adjustDragingRect(Rect moverect) {
            // A rectangle that fits fully inside a space keeps its dragged position. Otherwise the
            // space at least as wide as the item with the smallest distance wins. For a space
            // starting left of the rectangle, the distance is how far the rectangle overhangs its
            // right end; for any other space, it is how far the space starts to the right of the
            // rectangle. Example: spaces 50–120 and 160–300 and a 30-wide rectangle at 105 give
            // distances 15 and 55, so the item snaps to 90.
            if (rects.Count(p => p.Contains(moverect)) > 0) //完全被空白区域包含
            {
                this.Segment.SetTrackValue(this.Segment.TrackWidth, moverect.Left, false);
            }
            else {
                var intersects = rects.Where(p => p.Width >= moverect.Width).ToList();
                // With no space wide enough, the item stays where the last placement left it.
                if (intersects.Count > 0) {
                    var matchsp = intersects.OrderBy(space => {
                        return space.Left < moverect.Left ? moverect.Right - space.Right : space.Left - moverect.Left;
                    }).FirstOrDefault();
                    if (matchsp.Left < moverect.Left) {
                        moverect.Location = new Point(matchsp.Right - moverect.Width, moverect.Location.Y);
                        this.Segment.SetTrackValue(this.Segment.TrackWidth, moverect.Left, false);
                    }
                    else {
                        moverect.Location = matchsp.Location;
                        this.Segment.SetTrackValue(this.Segment.TrackWidth, moverect.Left, false);
                    }
                }
            }
            // Recorded on every call, even when no placement happened, so Resized reports the
            // item's current times.
            endTrackTime = new Tuple<long, long>(Segment.BeginTime, Segment.EndTime);
        }

    }
}
