/*
 * A WPF overlay window that sits on the screen region being recorded and shows its border and its
 * grey masks. It also lets the user drag the region, follow another window, or zoom into a part of
 * it that tracks the cursor. Region changes go through the RecRegion setter, which updates
 * RecordManager and resizes the window. Events from Rec start, pause, resume and stop a background
 * thread that animates the dash border, and stop or error events close the window. A close is
 * deferred through closeAfterAnimating while that thread runs. View-model property changes turn
 * zoom mode on and off; while it is on, a 40 ms timer recomputes the zoomed sub-region from the
 * cursor and sends it to RecordManager.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Drawing = System.Drawing;
using Zenvitor.ScreenRecorderPro3.Helpers;
using System.Windows.Input;
using System.Diagnostics;
using System.Windows.Threading;
using Zenvitor.Utils.Record;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.Utils.WinAPI;
using System.Threading;
using GalaSoft.MvvmLight;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    using Drawing = System.Drawing;
    public partial class RecBackgroundWindow : Window
    {
        private log4net.ILog log = log4net.LogManager.GetLogger(typeof(RecBackgroundWindow));

        /// <summary>
        /// When true, the window covers the region exactly with no 6-unit margin, the border
        /// rectangles stay hidden in normal display, and RestoreRecRect turns the animated border
        /// off.
        /// </summary>
        public bool IsFullscreen { get; set; }

        /// <summary>
        /// Decides whether the dash border is visible after loading and whether recording start and
        /// resume run the dash animation.
        /// </summary>
        public bool ShowAnimatingBorder { get; set; }
        /// <summary>
        /// Passed inverted to SetTransparent on load, combined with the Editing flag later, and
        /// picks the SizeAll cursor when recording starts.
        /// </summary>
        public bool CanMoveRegion { get; set; }

        private Drawing.Rectangle recRegion = Drawing.Rectangle.Empty;
        /// <summary>
        /// Region in device pixels. Assigning an equal rectangle does nothing, so repeated polling
        /// with an unchanged rectangle does not touch RecordManager or the window bounds.
        /// </summary>
        private Drawing.Rectangle RecRegion
        {
            get => recRegion;
            set
            {
                if (recRegion != value)
                {
                    recRegion = value;
                    RecordManager.EditRegion = RecRegion;
                    UpdateBounds();
                }
            }
        }
        /// <summary>
        /// Keeps the current size and changes only the origin. The setter pushes the new rectangle
        /// to EditRegion and resizes the window, then RecordManager is also told about the move
        /// together with the current zoom flag.
        /// </summary>
        public void MoveRecRegionToLocation(Drawing.Point dstLocation)
        {
            RecRegion = new Drawing.Rectangle(dstLocation, RecRegion.Size);
            RecordManager.MoveRegionLocation(dstLocation, isZoomState);
            UpdateLayout();
        }

        /// <summary>
        /// Used both for the zoomed sub-region and to hand the full region back when zoom or
        /// whiteboard mode ends; it does not change RecRegion itself.
        /// </summary>
        public void ZoomChangeRegion(Drawing.Rectangle rect) {
            RecordManager.ChangeRegion(rect);
        }

        public void HideMovingGripper()
        {
        }

        /// <summary>
        /// Goes through the RecRegion setter, so it gets the same change check and window resize.
        /// </summary>
        public void SetRecRegion(Drawing.Rectangle rect)
        {
            RecRegion = rect;
        }

        private ViewModels.RecBackgroundViewModel vm;
        /// <summary>
        /// Handle of the window whose rectangle the region follows; IntPtr.Zero means no window is
        /// being followed.
        /// </summary>
        private IntPtr followingWindow;
        private DispatcherTimer followWindowTimer;
        /// <summary>
        /// One-shot 500 ms timer that ends a border flicker; it is created on the first flicker and
        /// reused after that.
        /// </summary>
        private DispatcherTimer flickTimer;
        private bool movingRegion;
        private Visibility moveTempRectDashVisibility;
        private Visibility moveTempRectDotVisibility;
        /// <summary>
        /// Cursor position in screen pixels at mouse-down; each drag step is measured as an offset
        /// from this point, not from the previous move.
        /// </summary>
        private Point mouseDownPos;
        private Drawing.Rectangle mouseDownRegion;
        /// <summary>
        /// Union of all screen bounds captured at mouse-down, used to clamp the dragged region for
        /// the rest of the drag.
        /// </summary>
        private Drawing.Rectangle mouseDownScreenBounds;

        /// <summary>
        /// Rec events are bound here rather than in OnLoaded, so a recording that starts before the
        /// window loads is still seen. Topmost is off in debug mode only.
        /// </summary>
        public RecBackgroundWindow()
        {
            InitializeComponent();
            Loaded += OnLoaded;
            Topmost = !App.IsDebugMode;

            BindRecEvents();
        }

        /// <summary>
        /// Snaps the region to the window at once, then polls it every 20 ms. Passing IntPtr.Zero
        /// only stops polling and leaves the region where it last was.
        /// </summary>
        public void SetMonitorWindow(IntPtr hwnd)
        {
            followingWindow = hwnd;
            if (followingWindow != IntPtr.Zero)
            {
                SetRecRegion(WindowHelper.GetWindowRect(hwnd));
                if (followWindowTimer == null)
                {
                    followWindowTimer = new DispatcherTimer()
                    {
                        Interval = new TimeSpan(0, 0, 0, 0, 20)
                    };

                    // The timer is created only once and reads the current handle on each tick, so
                    // a later call with a different handle polls the new window.
                    followWindowTimer.Tick += ((sender, args) =>
                    {
                        SetRecRegion(WindowHelper.GetWindowRect(followingWindow));
                    });
                }
                followWindowTimer.Start();
            }
            else
            {
                followWindowTimer?.Stop();
            }
        }

        /// <summary>
        /// Queued through SafeBeginInvokeCallback instead of running inline, so callers do not wait
        /// for the visibility change.
        /// </summary>
        public void FlickerRecRegion()
        {
            this.SafeBeginInvokeCallback(() =>
            {
                FlickerBorder();
            });
        }

        /// <summary>
        /// Events are unbound first so no Rec callback reaches a closing window. If the dash thread
        /// is running, closeAfterAnimating is set and the loop stopped, so the thread's exit path
        /// also calls Close.
        /// </summary>
        public void CloseBackground()
        {
            this.SafeBeginInvokeCallback(() =>
            {
                UnBindRecEvents();
                if (!animatingStarted)
                {
                    Close();
                }
                else
                {
                    closeAfterAnimating = true;
                    StopAnimating();
                    Close();
                }
            });
        }

        /// <summary>
        /// The view model is read here because DataContext is not available in the constructor.
        /// RestoreRecRect(false) sizes the inner border from the window size without touching the
        /// recorder region.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            vm = DataContext as RecBackgroundViewModel;
            if (vm != null)
            {
                vm.PropertyChanged += OnVMPropertyChanged;
                vm.UIRecOptions.PropertyChanged += OnVMUIRecOptionsPropertyChanged;
            }

            RestoreRecRect(false);
            this.DisableAltF4();
            this.SetTransparent(!CanMoveRegion);
            UpdateBounds();
            // All three border rectangles follow one rule: hidden when fullscreen or when no
            // animated border is wanted, visible otherwise.
            rectRecBack.Visibility = rectRecDash.Visibility = rectRecDashDrag.Visibility = IsFullscreen || !ShowAnimatingBorder ? Visibility.Hidden : Visibility.Visible;

            OnLanguageChanged();
            Localization.Localization.LanguageChanged += OnLanguageChanged;
        }

        /// <summary>
        /// Stops every timer and removes the handlers on Rec, Localization and the view model, so
        /// none of them fire into a closed window.
        /// </summary>
        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            updateZoomRegionTimer?.Stop();
            followWindowTimer?.Stop();
            vm?.DisposeDelegate();
            UnBindRecEvents();
            log.Debug("Closed.");
            Localization.Localization.LanguageChanged -= OnLanguageChanged;
            if (vm != null)
            {
                vm.PropertyChanged -= OnVMPropertyChanged;
                vm.UIRecOptions.PropertyChanged -= OnVMUIRecOptionsPropertyChanged;
            }
        }

        /// <summary>
        /// recRegion is in device pixels and the window is positioned in device-independent units,
        /// so it is converted first. Outside fullscreen the window is padded by 6 units on each
        /// side. For example, with a 1:1 conversion, region (100,100,800x600) gives window bounds
        /// (94,94,812x612).
        /// </summary>
        private void UpdateBounds()
        {
            var rect = CoordinateHelper.ToDeviceIndependent(recRegion);
            double offset = 6;
            if (IsFullscreen)
            {
                this.SetBounds(new Rect(rect.X, rect.Y, rect.Width, rect.Height));
            }
            else
            {
                this.SetBounds(new Rect(rect.X - offset, rect.Y - offset, rect.Width + offset * 2, rect.Height + offset * 2));
            }
        }

        private void UpdateRecBackBounds()
        {
        }

        /// <summary>
        /// Shows the border state that is the inverse of the normal one for 500 ms. For example, in
        /// fullscreen the border is normally hidden, so it is shown until the timer fires.
        /// OnFlickTimerTick then puts back the normal visibility.
        /// </summary>
        private void FlickerBorder()
        {
            rectRecBack.Visibility = rectRecDash.Visibility = rectRecDashDrag.Visibility = IsFullscreen || !ShowAnimatingBorder ? Visibility.Visible : Visibility.Hidden;
            if (flickTimer == null)
            {
                flickTimer = new DispatcherTimer()
                {
                    Interval = new TimeSpan(0, 0, 0, 0, 500)
                };
                flickTimer.Tick += OnFlickTimerTick;
            }
            flickTimer.Start();
        }

        /// <summary>
        /// Stops itself first so the flicker ends after one interval, then applies the same
        /// visibility rule that OnLoaded uses.
        /// </summary>
        private void OnFlickTimerTick(object sender, EventArgs e)
        {
            flickTimer.Stop();
            rectRecBack.Visibility = IsFullscreen || !ShowAnimatingBorder ? Visibility.Hidden : Visibility.Visible;
            rectRecDash.Visibility = rectRecDashDrag.Visibility = IsFullscreen || !ShowAnimatingBorder ? Visibility.Hidden : Visibility.Visible;
        }

        /// <summary>
        /// Takes a snapshot of the cursor, the region and the screen bounds so OnMouseMove can work
        /// from fixed reference values. It swaps the dash border for the dotted one, and the mouse
        /// is captured so moves outside the window still arrive. RecordManager is told that a move
        /// is in progress.
        /// </summary>
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                mouseDownPos = PointToScreen(e.GetPosition(this));
                mouseDownRegion = RecRegion;
                mouseDownScreenBounds = ScreenHelper.GetAllScreenBounds();

                moveTempRectDashVisibility = rectRecDash.Visibility;
                moveTempRectDotVisibility = rectRecDots.Visibility;

                rectRecDash.Visibility = Visibility.Hidden;
                rectRecDots.Visibility = Visibility.Visible;

                CaptureMouse();
                movingRegion = true;
                Models.RecordManager.SetMovingRegion(true);
            }
            UpdateLayout();
        }

        /// <summary>
        /// After a drag, restores the border visibilities saved at mouse-down; without a drag,
        /// forces the dash border on and the dots off. Capture is released in both cases.
        /// </summary>
        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);
            if (movingRegion)
            {
                Models.RecordManager.SetMovingRegion(false);
                rectRecDash.Visibility = moveTempRectDashVisibility;
                rectRecDots.Visibility = moveTempRectDotVisibility;

                movingRegion = false;
            }
            else
            {
                rectRecDash.Visibility = Visibility.Visible;
                rectRecDots.Visibility = Visibility.Hidden;
            }
            ReleaseMouseCapture();
        }

        /// <summary>
        /// New origin = origin at mouse-down + cursor offset, clamped per axis so the whole region
        /// stays inside the screen bounds. Example: left 100, width 800, bounds 0..1920, cursor
        /// moved +1100 gives 1200, but 1200+800 &gt; 1920, so left = 1120. The move is applied only
        /// when the clamped point differs from the origin at mouse-down.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (movingRegion)
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    var cursorPos = PointToScreen(e.GetPosition(this));
                    int left = mouseDownRegion.Left + (int)(cursorPos.X - mouseDownPos.X);
                    if (left < mouseDownScreenBounds.Left)
                    {
                        left = mouseDownScreenBounds.Left;
                    }
                    else if (left + mouseDownRegion.Width > mouseDownScreenBounds.Right)
                    {
                        left = mouseDownScreenBounds.Right - mouseDownRegion.Width;
                    }
                    int top = mouseDownRegion.Top + (int)(cursorPos.Y - mouseDownPos.Y);
                    if (top < mouseDownScreenBounds.Top)
                    {
                        top = mouseDownScreenBounds.Top;
                    }
                    else if (top + mouseDownRegion.Height > mouseDownScreenBounds.Bottom)
                    {
                        top = mouseDownScreenBounds.Bottom - mouseDownRegion.Height;
                    }

                    if (left != mouseDownRegion.X || top != mouseDownRegion.Y)
                    {
                        MoveRecRegionToLocation(new Drawing.Point(left, top));
                    }
                }
            }
        }

        /// <summary>
        /// These flags are written on the UI thread and read by the dash animation thread without
        /// locking; closeAfterAnimating makes the thread close the window when its loop ends.
        /// </summary>
        private bool animatingStarted;
        private bool animatingPaused;
        private bool closeAfterAnimating;
        /// <summary>
        /// Clears any pause. A new thread starts only when none is marked as running, so repeated
        /// start events do not stack threads.
        /// </summary>
        private void StartAnimating()
        {
            animatingPaused = false;
            if (!animatingStarted)
            {
                animatingStarted = true;
                AnimatingThreadStart();
            }
        }

        /// <summary>
        /// Only clears the flag; the thread sees it within about one 200 ms sleep and then leaves
        /// its loop.
        /// </summary>
        private void StopAnimating()
        {
            animatingStarted = false;
        }

        private void PauseAnimating()
        {
            animatingPaused = true;
        }

        private void ResumeAnimating()
        {
            animatingPaused = false;
        }

        /// <summary>
        /// Every 200 ms the loop shifts the dash offset by 2 on the UI thread, which makes the
        /// dashes crawl. While paused it only sleeps. When the loop ends it closes the window if
        /// closeAfterAnimating was set. Because it is a background thread, it does not keep the
        /// process alive.
        /// </summary>
        private void AnimatingThreadStart()
        {
            var thread = new Thread(() =>
            {
                while (animatingStarted)
                {
                    if (animatingPaused)
                    {
                        Thread.Sleep(200);
                    }
                    else
                    {
                        this.SafeInvokeCallback(() =>
                        {
                            rectRecDash.StrokeDashOffset -= 2;
                        });

                        if (!animatingStarted)
                        {
                            break;
                        }
                        Thread.Sleep(200);
                    }
                }

                if (closeAfterAnimating)
                {
                    this.SafeInvokeCallback(() =>
                    {
                        Close();
                    });
                }
            });
            thread.IsBackground = true;
            thread.Start();
        }

        private void BindRecEvents()
        {
            Rec.onStart += OnRecStart;
            Rec.onError += OnRecError;
            Rec.onPaused += OnRecPaused;
            Rec.onResume += OnRecResume;
            Rec.onStopping += OnRecStopping;
        }

        private void UnBindRecEvents()
        {
            Rec.onStart -= OnRecStart;
            Rec.onError -= OnRecError;
            Rec.onPaused -= OnRecPaused;
            Rec.onResume -= OnRecResume;
            Rec.onStopping -= OnRecStopping;
        }

        /// <summary>
        /// Clearing zoomRect makes any later zoom start from the centred placement. The window
        /// closes at once unless the dash thread runs, in which case the thread does the close.
        /// Following a window stops in both cases.
        /// </summary>
        private void OnRecStopping(string sessionID, enumRecStopType stopType, string outputFile, long millisecond)
        {
            log.DebugFormat("OnRecStopping {0}, {1}, {2}.", sessionID, stopType, outputFile);
            this.SafeBeginInvokeCallback(() =>
            {
                UnBindRecEvents();
                updateZoomRegionTimer?.Stop();
                zoomRect = System.Drawing.Rectangle.Empty;
                if (!animatingStarted)
                {
                    Close();
                }
                else
                {
                    closeAfterAnimating = true;
                    StopAnimating();
                }
                SetMonitorWindow(IntPtr.Zero);
            });
        }

        /// <summary>
        /// Resumes only when the animated border is enabled, which RestoreRecRect turns off in
        /// fullscreen.
        /// </summary>
        private void OnRecResume(string identify)
        {
            log.DebugFormat("OnRecResume: {0}", identify);
            this.SafeInvokeCallback(() =>
            {
                if (ShowAnimatingBorder)
                {
                    ResumeAnimating();
                }
            });
        }

        private void OnRecPaused(string identify, long millisecond)
        {
            log.DebugFormat("OnRecPaused: {0}, {1}.", identify, millisecond);
            this.SafeInvokeCallback(() =>
            {
                PauseAnimating();
            });
        }

        /// <summary>
        /// Unlike the stop path, closeAfterAnimating is set and the loop stopped even after a
        /// direct Close.
        /// </summary>
        private void OnRecError(string identify, enumErrorCode erroCode, string message)
        {
            log.DebugFormat("OnRecError: {0}, {1}, {2}.", identify, erroCode.ToString(), message);
            this.SafeInvokeCallback(() =>
            {
                updateZoomRegionTimer?.Stop();
                UnBindRecEvents();
                if (!animatingStarted)
                {
                    Close();
                }
                closeAfterAnimating = true;
                StopAnimating();
            });
        }

        private void OnRecStart(string identify)
        {
            log.DebugFormat("OnRecStart {0}.", identify);
            this.SafeInvokeCallback(() =>
            {
                Cursor = CanMoveRegion ? System.Windows.Input.Cursors.SizeAll : System.Windows.Input.Cursors.Arrow;
                if (ShowAnimatingBorder)
                {
                    StartAnimating();
                }
            });
        }

        /// <summary>
        /// isZoomState and isZoomFrozen mirror the view model for the timer tick. zoomRect is the
        /// zoom window in device-independent units, relative to the region's top-left; Empty means
        /// no position has been chosen yet.
        /// </summary>
        private bool isZoomState;
        private bool isZoomFrozen;
        private Drawing.Rectangle zoomRect;
        private Visibility savedRectBackVisibility;
        private Visibility savedRectDashVisibility;
        private DispatcherTimer updateZoomRegionTimer;
        /// <summary>
        /// Counts 40 ms zoom ticks; 125 ticks is about 5 seconds, after which the hotkey tip is
        /// hidden.
        /// </summary>
        private int zoomTickCount;
        /// <summary>
        /// Entering zoom resets the tick count, starts the 40 ms tracking timer, saves the border
        /// visibilities and shows the dotted frame. The hotkey tip is shown only once, clearing the
        /// setting, and only if a zoom hotkey is set. Leaving zoom restores the saved visibilities
        /// and the full region, but only when the timer exists, meaning zoom was entered before.
        /// Freezing stops tracking; unfreezing restarts it only while still in zoom state.
        /// </summary>
        private void OnVMPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(vm.IsZoomState):
                    isZoomState = vm.IsZoomState;
                    if (vm.IsZoomState)
                    {
                        log.InfoFormat("Do zoom！");

                        if (updateZoomRegionTimer == null)
                        {
                            updateZoomRegionTimer = new DispatcherTimer();
                            updateZoomRegionTimer.Interval = new TimeSpan(0, 0, 0, 0, 40);
                            updateZoomRegionTimer.Tick += OnMouseMoveUpdateRegion;
                        }

                        zoomTickCount = 0;
                        updateZoomRegionTimer.Start();
                        savedRectBackVisibility = rectRecBack.Visibility;
                        savedRectDashVisibility = rectRecDash.Visibility;
                        rectRecBack.Visibility = Visibility.Visible;
                        rectRecDash.Visibility = Visibility.Hidden;
                        rectRecDots.Visibility = Visibility.Visible;

                        if (AppSettings.ShowRecZoomTip && HotkeyValid(AppSettings.HotkeyRecZoom))
                        {
                            AppSettings.ShowRecZoomTip = false;
                            tbZoomTip.Visibility = Visibility.Visible;
                            // Puts the tip one sixth of the way down the window.
                            tbZoomTip.Margin = new Thickness(0, gridRoot.ActualHeight / 6, 0, 0);
                        }
                        
                    }
                    else
                    {
                        isZoomFrozen = false;
                        if (updateZoomRegionTimer != null)
                        {
                            updateZoomRegionTimer.Stop();
                            rectRecBack.Visibility = savedRectBackVisibility;
                            rectRecDash.Visibility = savedRectDashVisibility;
                            rectRecDots.Visibility = Visibility.Hidden;
                            tbZoomTip.Visibility = Visibility.Collapsed;
                            RestoreRecRect(true);
                        }
                    }
                    break;
                case nameof(vm.IsZoomFrozen):
                    isZoomFrozen = vm.IsZoomFrozen;
                    if (vm.IsZoomFrozen)
                    {
                        log.InfoFormat("Frozen zoom！");

                        if (updateZoomRegionTimer != null)
                        {
                            updateZoomRegionTimer.Stop();
                        }
                    }
                    else
                    {
                        if (updateZoomRegionTimer != null && isZoomState)
                        {
                            updateZoomRegionTimer.Start();
                        }
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Editing makes the window transparent, as does a window that cannot be moved. Entering
        /// the whiteboard sends the full region to the recorder; leaving it sends the last zoom
        /// rectangle, if one exists.
        /// </summary>
        private void OnVMUIRecOptionsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(vm.UIRecOptions.Editing))
            {
                this.SetTransparent(vm.UIRecOptions.Editing || !CanMoveRegion);
            }
            else if (e.PropertyName == nameof(vm.UIRecOptions.IsInWhiteBoard))
            {
                if (UIRecOptions.Instance.IsInWhiteBoard)
                {
                    ZoomChangeRegion(RecRegion);
                }
                else
                {
                    if (!zoomRect.IsEmpty)
                        ZoomChangeRegion(zoomRect);
                }
            }
        }

        /// <summary>
        /// Zoom window size = region size × ratio, with the ratio clamped to 0.25..0.75. On the
        /// first tick, each axis centres the window on the cursor once the cursor is past the first
        /// quarter of the region; otherwise that axis starts at 0. Later ticks use a dead zone: the
        /// window moves only when the cursor leaves its middle half, and it is pushed just far
        /// enough to put the cursor back on that edge. A cursor outside the region pins the window
        /// to that side.
        /// </summary>
        void OnMouseMoveUpdateRegion(object sender, EventArgs e)
        {
            zoomTickCount++;
            if (zoomTickCount >= 125)
            {
                tbZoomTip.Visibility = Visibility.Collapsed;
            }
            if (isZoomState && !isZoomFrozen)
            {
                System.Drawing.Point cursorPoint = new System.Drawing.Point();
                User32.GetCursorPos(ref cursorPoint);
                cursorPoint = CoordinateHelper.ToDeviceIndependent(cursorPoint);

                var r = CoordinateHelper.ToDeviceIndependent(RecRegion);
                Point p = new Point(0, 0);
                float ratio = System.Math.Max(0.25f, System.Math.Min(0.75f, AppSettings.RecZoomRatio));
                if (zoomRect == Drawing.Rectangle.Empty)
                {
                    if (cursorPoint.X - r.Left - r.Width / 4 >= 0)
                    {
                        p.X = cursorPoint.X - r.Left - (r.Width * ratio / 2);
                    }
                    if (cursorPoint.Y - r.Top - r.Height / 4 >= 0)
                    {
                        p.Y = cursorPoint.Y - r.Top - (r.Height * ratio / 2);
                    }
                }
                else
                {
                    p = new Point(zoomRect.X, zoomRect.Y);
                    if (cursorPoint.X > r.Left && cursorPoint.X < r.Right)
                    {
                        if (cursorPoint.X - r.Left - zoomRect.X < r.Width * ratio / 4)
                        {
                            // Example: width 1000, ratio 0.5, zoomRect.X 200; the dead zone is
                            // 325..575 relative. A cursor at 650 gives p.X = 650 − 375 = 275.
                            p.X = cursorPoint.X - r.Left - (r.Width * ratio / 4);
                        }
                        else if (cursorPoint.X - r.Left - zoomRect.X > r.Width * ratio / 4 * 3)
                        {
                            p.X = cursorPoint.X - r.Left - (r.Width * ratio / 4 * 3);
                        }
                    }
                    else if (cursorPoint.X <= r.Left)
                    {
                        p.X = 0;
                    }
                    else if (cursorPoint.X >= r.Right)
                    {
                        p.X = r.Width * (1 - ratio);
                    }

                    if (cursorPoint.Y > r.Top && cursorPoint.Y < r.Bottom)
                    {
                        if (cursorPoint.Y - r.Top - zoomRect.Y < r.Height * ratio / 4)
                        {
                            p.Y = cursorPoint.Y - r.Top - (r.Height * ratio / 4);
                        }
                        else if (cursorPoint.Y - r.Top - zoomRect.Y > r.Height * ratio / 4 * 3)
                        {
                            p.Y = cursorPoint.Y - r.Top - (r.Height * ratio / 4 * 3);
                        }
                    }
                    else if (cursorPoint.Y <= r.Top)
                    {
                        p.Y = 0;
                    }
                    else if (cursorPoint.Y >= r.Bottom)
                    {
                        p.Y = r.Height * (1 - ratio);
                    }
                }

                // Final clamp keeps the zoom window inside the region: the origin stays between 0
                // and size × (1 − ratio), so 0..500 in the example above.
                if (p.X < 0)
                {
                    p.X = 0;
                }
                if (p.Y < 0)
                {
                    p.Y = 0;
                }
                if (p.X > r.Width * (1 - ratio))
                {
                    p.X = r.Width * (1 - ratio);
                }
                if (p.Y > r.Height * (1 - ratio))
                {
                    p.Y = r.Height * (1 - ratio);
                }

                System.Drawing.Rectangle curRect = new System.Drawing.Rectangle((int)p.X, (int)p.Y, (int)(r.Width * ratio), (int)(r.Height * ratio));
                // An unchanged rectangle returns early, so the recorder is not told again while
                // the cursor stays in the dead zone.
                if (curRect == zoomRect)
                {
                    return;
                }
                // The tip is hidden at the first real move after the initial placement, not at the
                // placement itself.
                if (!zoomRect.IsEmpty)
                {
                    tbZoomTip.Visibility = Visibility.Collapsed;
                }
                zoomRect = curRect;

                var zoomDeviceDependRect = CoordinateHelper.ToDeviceDependent(zoomRect);
                // The relative rectangle is converted to device pixels and then shifted by the
                // region's pixel origin, giving the absolute rectangle the recorder expects.
                Drawing.Rectangle newZoomRect = new System.Drawing.Rectangle(new Drawing.Point(zoomDeviceDependRect.Left + RecRegion.Left, zoomDeviceDependRect.Top + RecRegion.Top), zoomDeviceDependRect.Size);

                double onePixel = CoordinateHelper.ToDeviceIndependent(1);
                double offset = 6;
                rectRecBack.Width = zoomRect.Width + offset;
                rectRecBack.Height = zoomRect.Height + offset;
                rectRecBack.Margin = new Thickness(zoomRect.X, zoomRect.Y, 0, 0);
                // The grey rectangles mask the four areas outside the zoom window; a side is 0
                // when the window touches that edge. In fullscreen there is no window margin, so
                // the 6-unit offset is subtracted there.
                if (IsFullscreen)
                {
                    leftGrayRect.Width = (zoomRect.X - offset) <= 0 ? 0 : (zoomRect.X - offset + onePixel);
                    topGrayRect.Height = (zoomRect.Y - offset) <= 0 ? 0 : (zoomRect.Y - offset + onePixel);
                    rightGrayRect.Width = (r.Width - zoomRect.Right - offset) <= 0 ? 0 : (r.Width - zoomRect.Right - offset + onePixel);
                    bottomGrayRect.Height = (r.Height - zoomRect.Bottom - offset) <= 0 ? 0 : (r.Height - zoomRect.Bottom - offset + onePixel);
                    rectRecBack.Margin = new Thickness(zoomRect.X - offset, zoomRect.Y - offset, 0, 0);
                }
                else
                {
                    leftGrayRect.Width = (zoomRect.X ) <= 0 ? 0 : (zoomRect.X + onePixel);
                    topGrayRect.Height = (zoomRect.Y ) <= 0 ? 0 : (zoomRect.Y + onePixel);
                    rightGrayRect.Width = (r.Width - zoomRect.Right) <= 0 ? 0 : (r.Width - zoomRect.Right + offset);
                    bottomGrayRect.Height = (r.Height - zoomRect.Bottom) <= 0 ? 0 : (r.Height - zoomRect.Bottom + offset);
                }
                
                // zoomRect is already updated, so a failed change is logged and is not retried
                // until the computed rectangle changes.
                try
                {
                    ZoomChangeRegion(newZoomRect);
                }
                catch (Exception ex){
                    log.Error("Zoom Change Failed! ex:"+ex.ToString());
                }
            }
        }

        /// <summary>
        /// Clears zoomRect so the next zoom starts from the centred placement. It fits the inner
        /// border to the window, inset by 2 device pixels, removes the grey masks and, if asked,
        /// gives the full region back to the recorder. In fullscreen it turns the animated border
        /// off for good.
        /// </summary>
        private void RestoreRecRect(bool needChangeZoom)
        {
            log.InfoFormat("Restore zoom！");
            zoomRect = Drawing.Rectangle.Empty;
            int borderThickness = CoordinateHelper.ToDeviceIndependent(2);
            rectRecBack.Height = Height - borderThickness;
            rectRecBack.Width = Width - borderThickness;
            rectRecBack.Margin = new Thickness(borderThickness, borderThickness, 0, 0);
            leftGrayRect.Width = 0;
            topGrayRect.Height = 0;
            rightGrayRect.Width = 0;
            bottomGrayRect.Height = 0;
            UpdateLayout();
            if (needChangeZoom)
            {
                ZoomChangeRegion(RecRegion);
            }

            if (IsFullscreen)
            {
                ShowAnimatingBorder = false;
                StopAnimating();
                rectRecBack.Visibility = rectRecDash.Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Null, empty and the literal "None" all count as no hotkey assigned.
        /// </summary>
        private bool HotkeyValid(string hotkey)
        {
            return !string.IsNullOrEmpty(hotkey) && (hotkey != "None");
        }

        /// <summary>
        /// Reads the hotkey setting each time it runs, so the tip shows the current binding in the
        /// current language, or nothing when no hotkey is set.
        /// </summary>
        private void OnLanguageChanged()
        {
            var hotkey = AppSettings.HotkeyRecZoom;
            tbZoomTip.Text = HotkeyValid(hotkey) ? Localization.Localization.Get("HotkeyRecZoom") + " " + hotkey : "";
        }
    }
}
