/*
 * Floating, always-on-top teleprompter. A DispatcherTimer scrolls the ScrollViewer inside
 * partTextBox one unit per tick, driven by the play, pause and reset buttons and the speed slider.
 * The window is resized by dragging a bottom-right grip: OnPreviewMouseDown records the start
 * state, OnMouseMove applies the new size, and the mouse-up handlers end it. A 500 ms
 * System.Timers timer hides the chrome after the pointer has been outside for 3 seconds during
 * playback. Mouse entry or pausing restores it through recoveryDisplay, and the view model's
 * IsMouseLeave flag records the hidden state.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System;
using System.Linq;
using System.Linq.Expressions;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;
using Cursor = System.Windows.Input.Cursor;
using Cursors = System.Windows.Input.Cursors;
using MessageBox = System.Windows.Forms.MessageBox;
using MouseEventArgs = System.Windows.Input.MouseEventArgs;
using Point = System.Windows.Point;
using Rectangle = System.Drawing.Rectangle;
using Size = System.Windows.Size;
using System.Windows.Media.Animation;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class TeleprompterWindow : Window
    {
        /// <summary>
        /// Set from DataContext on load. The timer and mouse handlers read it, so they rely on the
        /// DataContext being a TeleprompterViewModel.
        /// </summary>
        private TeleprompterViewModel vm;
        private DispatcherTimer scrollTimer = new DispatcherTimer();
        private bool isScrolling;

        private bool mouseIsDown = false;
        private Point mouseDownPos = new Point();
        private Rectangle mouseDownBounds = new Rectangle();
        /// <summary>
        /// Set on each left press to MOVING_BORDER (grip) or MOVING_OTHER, and reset to MOVING_NONE
        /// on release. Only MOVING_BORDER makes mouse moves resize the window.
        /// </summary>
        private int mouseMovingType = 0;
        private Rectangle mouseDownScreenBounds = new Rectangle();
        private System.Timers.Timer autoFloatTimer;
        private DateTime mouseLeaveTime;
        private bool isMouseLeave;
        private const int MOVING_NONE = 0;
        private const int MOVING_BORDER = 9;
        private const int MOVING_OTHER = 5;
        /// <summary>
        /// Side length of the bottom-right grip square, 25 scaled by DpiHelper on X. The cursor
        /// test and the press test share this value.
        /// </summary>
        private readonly int borderSize = ScreenRecorderPro3.Helpers.DpiHelper.GetScaledValue(25, ScaleXY.X);

        public TeleprompterWindow()
        {
            InitializeComponent();
            Loaded += OnLoaded;
            // AllowsTransparency cannot be changed once the window is shown, so it is set in the
            // constructor.
            if (!AppSettings.IsWin10)
            {
                AllowsTransparency = true;
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            vm = DataContext as TeleprompterViewModel;

            if (vm != null)
            {
                vm.CloseWindow += Close;
                vm.MinWindow += MinWindow;
            }
            Closed += OnClosed;
            SizeChanged += TeleprompterWindow_SizeChanged;
            this.Topmost = true;
            WindowHelper.SetWindowSetDisplay(this.GetHandle(), true);
            // A larger ScrollInterval means a shorter tick and faster scrolling. For example, 70
            // gives a 30 ms tick, about 33 one-unit steps per second.
            scrollTimer.Interval = TimeSpan.FromMilliseconds(100 - vm.ScrollInterval);
            scrollTimer.Tick += ScrollTimer_Tick;
            autoFloatTimer = new System.Timers.Timer()
            {
                Interval = 500
            };
            autoFloatTimer.Elapsed += OnAutoFloatTimerElapsed;
            autoFloatTimer.Start();
            mouseLeaveTime = DateTime.Now;
        }
        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);
            // The tooltip positions come from laid-out button positions, so they are computed
            // after the first render and again on every resize.
            this.tipPositionChange();
        }
        private void TeleprompterWindow_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            this.tipPositionChange();
        }
        private void tipPositionChange()
        {
            // Each tip is placed with its left edge on the button's left edge and its bottom 10
            // units above the button. This relies on the tip having an explicit Height.
            var rdTran = this.btnResetting.TransformToAncestor(this).Transform(new Point(0, 0));
            double tipLeft = rdTran.X;
            double tipTop = rdTran.Y - tipResetting.Height - 10;
            Canvas.SetLeft(this.tipResetting, tipLeft);
            Canvas.SetTop(this.tipResetting, tipTop);

            rdTran = this.btnPlay.TransformToAncestor(this).Transform(new Point(0, 0));
            tipLeft = rdTran.X;
            tipTop = rdTran.Y - tipPlay.Height - 10;
            Canvas.SetLeft(this.tipPlay, tipLeft);
            Canvas.SetTop(this.tipPlay, tipTop);
            // Play and pause share one spot, since only one of the two buttons is visible at a
            // time.
            Canvas.SetLeft(this.tipPause, tipLeft);
            Canvas.SetTop(this.tipPause, tipTop);
        }

        private void OnClosed(object sender, EventArgs e)
        {
            UIRecOptions.IsShowTeleprompter = false;
        }

        private void MinWindow()
        {
            WindowState = WindowState.Minimized;
        }

        private void btn_Click(object sender, RoutedEventArgs e)
        {
            var btn = sender as Control;
            if (btn == null) return;
            switch (btn.Name)
            {
                case "btnResetting":
                    var viewer = GetScrollViewer(partTextBox);
                    if (viewer == null) return;
                    viewer.ScrollToTop();
                    break;
                case "btnPlay":
                case "btnPause":
                    PlayOrPause();
                    break;
            }
        }

        public void PlayOrPause()
        {
            if (!isScrolling)
            {
                var viewer = GetScrollViewer(partTextBox);
                // Starting within one unit of the end rewinds first, so play after the text has
                // finished starts over. For example, an offset of 499.5 with a scrollable height
                // of 500 counts as finished.
                if (viewer != null && viewer.VerticalOffset + 1 >= viewer.ScrollableHeight)
                    viewer.ScrollToTop();
            }
            isScrolling = !isScrolling;
            SetPlayOrPauseVisib();
            StartOrPauseScrolling();
        }

        /// <summary>
        /// Shows the button for the other state. On pause it also brings back any hidden chrome,
        /// because auto-hide only applies during playback.
        /// </summary>
        private void SetPlayOrPauseVisib()
        {
            btnPlay.Visibility = isScrolling ? Visibility.Collapsed : Visibility.Visible;
            btnPause.Visibility = isScrolling ? Visibility.Visible : Visibility.Collapsed;
            if (!isScrolling)
            {
                vm.IsMouseLeave = false;
                recoveryDisplay();
            }
        }

        private void ScrollTimer_Tick(object sender, EventArgs e)
        {
            AutoText();
        }

        private void sldSpeed_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            // The tick period is recomputed only while ChangingProgress is set, which the slider's
            // preview mouse-down sets and mouse-up clears. Value changes made any other way leave
            // the running period unchanged.
            if (vm != null && vm.ChangingProgress)
                ChangeInterval();
        }

        private void sldSpeed_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            if (vm != null) vm.ChangingProgress = true;
        }

        private void sldSpeed_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            if (vm != null) vm.ChangingProgress = false;
        }

        private void ToggleScrolling(object sender, RoutedEventArgs e)
        {
            StartOrPauseScrolling();
        }
        public void AutoText()
        {
            var viewer = GetScrollViewer(partTextBox);
            if (viewer != null)
            {
                // Reaching the scrollable height stops the timer and switches back to the play
                // button.
                double next = viewer.VerticalOffset + 1;
                if (next < viewer.ScrollableHeight)
                    viewer.ScrollToVerticalOffset(next);
                else
                {
                    scrollTimer.Stop();
                    isScrolling = false;
                    SetPlayOrPauseVisib();
                }
            }
        }

        public void StartOrPauseScrolling()
        {
            if (isScrolling)
                scrollTimer.Start();
            else
                scrollTimer.Stop();
        }
        public void ChangeInterval()
        {
            if (scrollTimer != null)
                scrollTimer.Interval = TimeSpan.FromMilliseconds(100 - vm.ScrollInterval);
        }

        /// <summary>
        /// Depth-first search of the visual tree that returns the first ScrollViewer, the given
        /// object included, or null. It finds the viewer inside the text box's template.
        /// </summary>
        private static ScrollViewer GetScrollViewer(DependencyObject depObj)
        {
            if (depObj is ScrollViewer) return depObj as ScrollViewer;
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
            {
                var childDepObj = GetScrollViewer(VisualTreeHelper.GetChild(depObj, i));
                if (childDepObj != null)
                    return childDepObj;
            }
            return null;
        }
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            // Without a press, only the cursor is updated. During a press, the point goes to the
            // resize logic, which acts only for grip presses.
            if (!mouseIsDown)
            {
                UpdateCursor(e.GetPosition(this));
            }
            else
            {
                var pt = e.GetPosition(this);
                UpdateBoundsForPersent(pt);
            }
        }
        protected override void OnMouseUp(System.Windows.Input.MouseButtonEventArgs e)
        {
            base.OnPreviewMouseUp(e);
            this.mouseIsDown = false;
            this.ReleaseMouseCapture();
            this.mouseMovingType = MOVING_NONE;
        }
        protected override void OnMouseLeftButtonDown(System.Windows.Input.MouseButtonEventArgs e)
        {
            // A press on the grip skips DragMove, so the corner resizes instead of moving the
            // window. Other presses move the window only within the top 70 units.
            if (this.mouseMovingType != MOVING_BORDER)
            {
                base.OnMouseLeftButtonDown(e);
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    Point point = e.GetPosition(this);


                    if (point.Y < 70)
                    {
                        DragMove();
                    }
                }

                this.ReleaseMouseCapture();
                this.mouseIsDown = false;
            }
        }

        /// <summary>
        /// Both the preview and the bubbling mouse-up clear the press and capture, so a resize ends
        /// however the release arrives.
        /// </summary>
        protected override void OnPreviewMouseUp(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseUp(e);
            this.mouseIsDown = false;
            this.ReleaseMouseCapture();
            this.mouseMovingType = MOVING_NONE;
        }

        private void UpdateCursor(Point pt)
        {
            this.Cursor = Cursors.Arrow;
            // The diagonal cursor covers the same bottom-right square that GetMovingType treats as
            // the grip.
            if (pt.X > this.Width - this.borderSize && pt.Y > this.Height - this.borderSize)
            {
                this.Cursor = Cursors.SizeNWSE;
            }
        }


        private void UpdateBoundsForPersent(Point pt)
        {

            // A (0,0) point is ignored. Any mode other than MOVING_BORDER leaves the size at 0, so
            // no resize happens.
            if (pt.X == 0 && pt.Y == 0)
                return;

            Rectangle startBound = mouseDownBounds;
            Point pf = mouseDownPos;
            Rectangle screenBound = mouseDownScreenBounds;
            double minWidth = MinWidth, minHeight = MinHeight;
            double destX, destY, destWidth, destHeight;

            if (mouseMovingType == MOVING_BORDER)
            {
                destX = startBound.Left;
                destY = startBound.Top;
                destWidth = startBound.Width;
                destHeight = startBound.Height;

                // Left and top stay fixed while the size grows by the pointer's offset from the
                // press, clamped to MinWidth and MinHeight. For example, 400x300 pressed at
                // (390,290) and moved to (450,320) becomes 460x330.
                double xOffset = pt.X - pf.X;
                double yOffset = pt.Y - pf.Y;



                if (xOffset != 0 || yOffset != 0)
                {
                    var widthLong = startBound.Width + xOffset;
                    var heightLong = startBound.Height + yOffset;
                    destWidth = widthLong < minWidth ? minWidth : widthLong;
                    destHeight = heightLong < minHeight ? minHeight : heightLong;


                }
            }
            else
            {
                destX = destY = destWidth = destHeight = 0;
            }

            if (destWidth > 0 && destHeight > 0)
            {
                Rectangle destBound = new Rectangle((int)destX, (int)destY, (int)destWidth, (int)destHeight);
                destBound.Intersect(screenBound);
                SetWindowSize(destX, destY, destWidth, destHeight);
            }
        }
        private void SetWindowSize(double left, double top, double width, double height)
        {
            this.Left = left;
            this.Top = top;
            this.Width = width;
            this.Height = height;
        }

        protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseDown(e);


            if (e.LeftButton == MouseButtonState.Pressed)
            {
                // Records what UpdateBoundsForPersent needs. Capture is taken only for grip
                // presses, so the resize continues when the pointer leaves the window.
                mouseIsDown = true;
                mouseDownPos = e.GetPosition(this);
                mouseDownBounds = Bounds;
                mouseMovingType = GetMovingType(e.GetPosition(this));
                mouseDownScreenBounds = ScreenHelper.GetAllScreenBounds();
                if (mouseMovingType == MOVING_BORDER)
                {
                    this.CaptureMouse();
                }
            }
        }

        private int GetMovingType(Point pt)
        {
            if (pt.X > this.Width - this.borderSize && pt.Y > this.Height - this.borderSize)
            {
                return MOVING_BORDER;
            }

            return MOVING_OTHER;
        }

        private Rectangle Bounds
        {
            get
            {
                // The int casts truncate fractional positions and sizes.
                return new Rectangle((int)Left, (int)Top, (int)Width, (int)Height);
            }
            set
            {
                this.Left = value.Left;
                this.Top = value.Top;
                this.Width = value.Width;
                this.Height = value.Height;
            }
        }

        private void recoveryDisplay()
        {
            // Restores the bar heights, margin and opaque background that the auto-float timer
            // collapses.
            topBorder.Height = 40;
            bottomBorder.Height = 38;
            partDrag.Height = 10;
            partCentent.Margin = new Thickness(15, 17, 15, 17);
            partGrid.Background = new SolidColorBrush(Color.FromArgb(255, 34, 34, 34));

        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            mouseLeaveTime = DateTime.Now;
            isMouseLeave = true;
        }

        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);
            // Entering cancels the countdown and shows the chrome right away.
            isMouseLeave = false;
            vm.IsMouseLeave = false;
            recoveryDisplay();
        }

        private void OnAutoFloatTimerElapsed(object sender, ElapsedEventArgs e)
        {
            // Hides the chrome after more than 3000 ms outside during playback. Setting
            // vm.IsMouseLeave stops this from repeating for the same absence.
            if (isMouseLeave && !vm.IsMouseLeave && isScrolling)
            {
                if ((DateTime.Now - mouseLeaveTime).TotalMilliseconds > 3000)  // 检查是否超时
                {

                    vm.IsMouseLeave = true;
                    // Elapsed runs off the UI thread, so the element changes go through the
                    // application dispatcher.
                    Application.Current.Dispatcher.Invoke(new Action(() =>
                    {
                        topBorder.Height = 0;
                        bottomBorder.Height = 0;
                        partDrag.Height = 0;
                        partGrid.Background = new SolidColorBrush(Color.FromArgb(1, 0, 0, 0));

                    }));
                }

            }
            else if (isMouseLeave && !vm.IsMouseLeave && !isScrolling)
            {
                // While paused the countdown keeps restarting, so hiding comes 3 seconds after
                // playback resumes.
                mouseLeaveTime = DateTime.Now;
            }
        }
    }

}
