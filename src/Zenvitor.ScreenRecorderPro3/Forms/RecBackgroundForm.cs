/*
 * Shows a borderless overlay around the screen region being recorded and keeps the recorder's
 * capture region in step with it. Region changes go through the RecRegion setter, which updates
 * RecordManager.EditRegion and the form bounds. OnWindowShowUpdated then passes the effective
 * capture rectangle to Rec.ChangeRegionSynchronized: the zoom rectangle while zooming, otherwise
 * the full region. DrawOnBitmapBuffer paints the border, the zoom mask and the hotkey tip into the
 * form's bitmap. Rec events start and stop the dash animation and close the form on stop or error.
 * View-model changes turn zoom mode on and off, and a 100 ms timer then moves the zoom rectangle
 * after the mouse.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.ScreenRecorderPro3.Drawing;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Recording;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.Utils.Record;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Forms
{
    public partial class RecBackgroundForm : DirectDrawForm
    {
        /// <summary>
        /// Set in both the constructor and OnLoad, and cleared in OnClosed, so it is null once the
        /// form has closed.
        /// </summary>
        public static RecBackgroundForm Instance { get; private set; }

        private ILog log = LogManager.GetLogger(typeof(RecBackgroundForm));

        /// <summary>
        /// Source of the zoom-state and UI-option notifications; its handlers are attached in
        /// OnLoad and detached in OnClosed.
        /// </summary>
        private RecBackgroundViewModel vm = new RecBackgroundViewModel();
        /// <summary>
        /// Written by OnRecRecRegionDraw from the recorder's left/top/width/height values.
        /// </summary>
        private Rectangle drawRegion = Rectangle.Empty;
        /// <summary>
        /// Recorded area in screen coordinates. Write it through RecRegion so that the recorder and
        /// the form bounds follow; UpdateMyBounds and the zoom code read this field directly.
        /// </summary>
        private Rectangle recRegion = Rectangle.Empty;

        /// <summary>
        /// Cleared by OnRecRegionReset and set again by OnRecRecRegionDraw. While it is false the
        /// border is drawn with the same flag as when not flickering, and the zoom mask and tip are
        /// skipped.
        /// </summary>
        private bool canRegionDraw = true;

        /// <summary>
        /// Last rectangle handed over in OnWindowShowUpdated; only a change against it triggers the
        /// RecBoundShowDelay pause.
        /// </summary>
        private Rectangle captureRect = Rectangle.Empty;



        #region Borders
        /// <summary>
        /// Draws the border, dashes and mask, and supplies the gripper sizes that UpdateMyBounds
        /// pads the form with.
        /// </summary>
        private readonly RecBorderRender borderRender = new RecBorderRender();

        /// <summary>
        /// When true the form bounds equal the region with no gripper padding, and the flicker flag
        /// test in DrawOnBitmapBuffer is inverted.
        /// </summary>
        public bool IsFullscreen { get; set; }

        /// <summary>
        /// Read on recording start and resume to decide whether the dash animation timer runs.
        /// </summary>
        public bool ShowAnimatingBorder { get; set; }

        /// <summary>
        /// The setter acts only when the value differs, so the 20 ms window-follow ticks that
        /// report an unchanged rectangle cause no recorder update or bounds change.
        /// </summary>
        private Rectangle RecRegion
        {
            get { return recRegion; }
            set
            {
                if (recRegion != value)
                {
                    recRegion = value;
                    // 需要重新赋值区域
                    RecordManager.EditRegion = RecRegion;
                    UpdateMyBounds();
                }
            }
        }

        /// <summary>
        /// Handle of the window whose rectangle the region tracks; 0 means no tracking.
        /// </summary>
        private nint followingWindow;
        private System.Windows.Forms.Timer followWindowTimer;

        /// <summary>
        /// Keeps the current size and moves only the origin. RecordManager gets the new location
        /// together with the current zoom state before the redraw. OnMouseMove calls this with a
        /// location already clamped to the screens.
        /// </summary>
        public void MoveRecRegionToLocation(Point dstLocation)
        {
            RecRegion = new Rectangle(dstLocation, RecRegion.Size);
            RecordManager.MoveRegionLocation(dstLocation, isZoomState);
            UpdateWindowShow();
        }

        /// <summary>
        /// Used both for the moving zoom rectangle and for putting the recorder back on the full
        /// region (restore, whiteboard).
        /// </summary>
        public void ZoomChangeRegion(Rectangle rect)
        {
            RecordManager.ChangeRegion(rect);
        }

        /// <summary>
        /// When false, OnLoad and the Editing option pass true to SetTransparent, and OnRecStart
        /// sets an arrow cursor instead of the move cursor.
        /// </summary>
        public bool CanMoveRegion { get; set; }

        public void HideMovingGripper()
        {

        }

        public void SetRecRegion(Rectangle rect)
        {
            RecRegion = rect;
        }

        /// <summary>
        /// A handle of 0 stops tracking. Any other handle copies that window's rectangle at once
        /// and then again every 20 ms. The timer is created once and reused, and its tick reads the
        /// followingWindow field, so a later call with another handle retargets the same timer.
        /// </summary>
        public void SetMonitorWindow(nint hwnd)
        {
            followingWindow = hwnd;
            if (followingWindow == 0)
            {
                followWindowTimer?.Stop();
                return;
            }

            SetRecRegion(WindowHelper.GetWindowRect(hwnd));

            if (followWindowTimer == null)
            {
                followWindowTimer = new System.Windows.Forms.Timer { Interval = 20 };
                followWindowTimer.Tick += (o, e) => SetRecRegion(WindowHelper.GetWindowRect(followingWindow));
            }
            followWindowTimer.Start();
        }
        #endregion

        #region Flicker border
        private bool isFlickering;
        private System.Windows.Forms.Timer flickTimer;

        /// <summary>
        /// Public entry point; the timer start and the redraw happen in FlickerBorder, queued
        /// through SafeBeginInvokeCallback.
        /// </summary>
        public void FlickerRecRegion()
        {
            this.SafeBeginInvokeCallback(() => FlickerBorder());
        }
        #endregion

        #region Ctor

        /// <summary>
        /// TopMost is off in debug mode. Rec events are bound here, before OnLoad, so a recording
        /// start can reach the form before it has loaded.
        /// </summary>
        public RecBackgroundForm()
        {
            InitializeComponent();

            TopMost = !App.IsDebugMode;

            BindRecEvents();

            Instance = this;
        }

        /// <summary>
        /// Passing false to RestoreRecRect clears any zoom rectangle without telling the recorder.
        /// DisableUserClose is set so the form stays until a Rec stop or error closes it.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            vm.PropertyChanged += OnVMPropertyChanged;
            vm.UIRecOptions.PropertyChanged += OnVMUIRecOptionsPropertyChanged;

            RestoreRecRect(false);

            DisableUserClose = true;

            SetTransparent(!CanMoveRegion);

            UpdateMyBounds();

            Instance = this;
        }

        /// <summary>
        /// Stops the zoom timer and detaches from Rec and the view model so that no late event
        /// touches the closed form, then clears Instance.
        /// </summary>
        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);

            updateZoomRegionTimer?.Stop();

            UnBindRecEvents();

            log.Debug("Closed.");
            vm.DisposeDelegate();
            vm.PropertyChanged -= OnVMPropertyChanged;
            vm.UIRecOptions.PropertyChanged -= OnVMUIRecOptionsPropertyChanged;

            Instance = null;
        }

        #endregion

        /// <summary>
        /// Redraws the whole overlay into the bitmap from a cleared transparent state on each call,
        /// so nothing from earlier frames remains.
        /// </summary>
        protected override void DrawOnBitmapBuffer(Bitmap bitmap)
        {
            var region = RecRegion;
            using (var g = Graphics.FromImage(bitmap))
            {
                g.Clear(Color.Transparent);

                // RecRegion is in screen coordinates and the bitmap is in form coordinates. For a
                // region at (100,100) and a form at (94,94), the border is drawn at (6,6).
                var drawRegion = region;
                //solid rectangle

                drawRegion.Offset(-this.Left, -this.Top);

                // The normal border appears only outside zoom mode and only when RecShowBoundary
                // is on.
                if (!isZoomState && AppSettings.RecShowBoundary)
                {
                    // 录制时边框应该常亮，例如led灯
                    // 窗口录制或者显示【REC】时需要闪烁，达到提示效果
                    bool flicker = IsFullscreen ? isFlickering : !isFlickering;
                    // Full screen passes isFlickering itself and other modes pass its inverse, so
                    // the same flicker pulse flips the border in opposite directions for the two
                    // cases.
                    borderRender.DrawBorderWithAnimate(g, drawRegion, borderDashPos, !canRegionDraw || !flicker, !IsFullscreen);
                }

                // The zoom mask needs a computed zoom rectangle; before the first zoom tick
                // zoomRect is empty and nothing is drawn.
                if (isZoomState && canRegionDraw && !zoomRect.IsEmpty)
                {
                    var zr = zoomRect;
                    zr.Offset(-this.Left, -this.Top);

                    // Masks the recorded region outside the zoom rectangle. The dashed zoom
                    // outline is hidden for the 500 ms of a flicker.
                    borderRender.DrawMask(g, drawRegion, zr);
                    if (!isFlickering && AppSettings.RecShowBoundary)
                    {
                        borderRender.DrawBorderDash(g, zr);
                    }

                    // 缩放录制提示文字
                    var tipText = showZoomTip ? GetZoomTipText() : null;
                    // GetZoomTipText returns an empty string when neither zoom hotkey is set, so
                    // no tip is drawn then.
                    if (!string.IsNullOrEmpty(tipText))
                    {
                        var y = DpiHelper.GetScaledValue(38, ScaleXY.Y);
                        // Puts the tip in a band 38 DPI-scaled pixels high that sits directly
                        // above the zoom rectangle.
                        var zoomTipRect = new Rectangle(zr.Left, zr.Top - y, zr.Width, y);
                        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
                        g.DrawString(tipText, DrawingFonts.Font20, System.Drawing.Brushes.White, zoomTipRect, StrFormat.HCentered);
                    }
                }
            }
        }

        protected override void OnWindowShowUpdated()
        {
            base.OnWindowShowUpdated();

            // The capture target is the zoom rectangle only while zooming with a rectangle
            // computed and the whiteboard off; otherwise it is the whole recorded region.
            var rect = isZoomState && !zoomRect.IsEmpty && !UIRecOptions.Instance.IsInWhiteBoard ? zoomRect : recRegion;
            // Pauses for RecBoundShowDelay only when the target changes, so frames captured before
            // the overlay redraws are not recorded; unchanged targets pass straight through.
            if (captureRect != rect)
            {
                captureRect = rect;

                // avoid frames with update before UI change
                System.Threading.Thread.Sleep(AppSettings.RecBoundShowDelay);
            }

            // Called on every redraw, even when the rectangle is unchanged.
            Zenvitor.Utils.Record.Rec.ChangeRegionSynchronized(rect);
        }

        // region bounds, game hook not use this bounds.
        // us for mouse hit test
        private void UpdateMyBounds()
        {
            // Full screen uses the region itself, with no room for grippers.
            if (IsFullscreen)
            {
                Bounds = recRegion;
                return;
            }
            int hw = borderRender.VGripperSize.Width;
            int hh = borderRender.HGripperSize.Height;
            // Pads each side by the gripper thickness. With a region of (100,100,800,600) and
            // grippers 6 pixels thick, the bounds become (94,94,812,612).
            Bounds = new Rectangle(recRegion.X - hw, recRegion.Y - hh, recRegion.Width + hw * 2, recRegion.Height + hh * 2);
        }

        #region Border flicker
        /// <summary>
        /// 显示Rec,或者录制成功时，边框闪烁
        /// </summary>
        private void FlickerBorder()
        {
            // A single 500 ms timer is created once. A repeated call restarts it, which extends
            // the current pulse instead of stacking pulses.
            if (flickTimer == null)
            {
                flickTimer = new System.Windows.Forms.Timer { Interval = 500 };
                flickTimer.Tick += OnFlickTimerTick;
            }
            flickTimer.Start();
            isFlickering = true; // 闪烁开始
            UpdateWindowShow();
        }

        /// <summary>
        /// One-shot: the first tick stops the timer and ends the pulse.
        /// </summary>
        private void OnFlickTimerTick(object sender, EventArgs e)
        {
            flickTimer.Stop();
            isFlickering = false; // 闪烁结束
            UpdateWindowShow();
        }
        #endregion

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);

            // Moving by drag works only for rectangle-type recordings and only when
            // RecEnableMoveRegion is on; other clicks just redraw.
            if (e.Button == MouseButtons.Left && RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.rectangle && AppSettings.RecEnableMoveRegion)
            {
                // Stored in screen coordinates so that later moves compare screen to screen while
                // the form itself moves.
                mouseDownPos = PointToScreen(e.Location);
                mouseDownRegion = RecRegion;
                mouseDownScreenBounds = ScreenHelper.GetAllScreenBounds();
                movingRegion = true;

                RecordManager.SetMovingRegion(true);
            }
            //moving spot shows when mouse down
            UpdateWindowShow();
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (movingRegion)
            {
                RecordManager.SetMovingRegion(false);
                movingRegion = false;
                UpdateWindowShow();
            }
        }

        /// <summary>
        /// True between a qualifying left press and the release; OnMouseMove moves the region only
        /// while it is set.
        /// </summary>
        private bool movingRegion;
        private Point mouseDownPos;
        private Rectangle mouseDownRegion;
        private Rectangle mouseDownScreenBounds;
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (e.Location == mouseDownPos)
            {
                // do nothing
                return;
            }

            if (movingRegion)
            {
                var dstLocation = mouseDownRegion.Location;
                var dstMouseLocation = PointToScreen(e.Location);
                // The new origin is the region's origin at the press plus the mouse movement since
                // the press, so the grab point stays under the cursor.
                dstLocation.Offset(dstMouseLocation.X - mouseDownPos.X, dstMouseLocation.Y - mouseDownPos.Y);

                var screenBounds = ScreenHelper.GetAllScreenBounds();
                // Clamps the region inside the union of all screens. With screens spanning 0..1920
                // and a width of 800, a target X of 1300 becomes min(max(1300,0),1120) = 1120.
                dstLocation.X = Math.Min(Math.Max(dstLocation.X, screenBounds.Left), screenBounds.Right - RecRegion.Width);
                dstLocation.Y = Math.Min(Math.Max(dstLocation.Y, screenBounds.Top), screenBounds.Bottom - RecRegion.Height);
                MoveRecRegionToLocation(dstLocation);
                return;
            }
        }

        /// <summary>
        /// Dash phase passed to the border renderer; it cycles from 0 to DashLength*2-1.
        /// </summary>
        private int borderDashPos = 0;
        private System.Windows.Forms.Timer borderAnimateTimer;

        #region timer animate
        /// <summary>
        /// 使用计时器修改的边框大小变化动画
        /// </summary>
        private void StartAnimating()
        {
            if (borderAnimateTimer == null)
            {
                // A single 50 ms timer is created once and reused across pause and resume.
                borderAnimateTimer = new System.Windows.Forms.Timer() { Interval = 50 };
                borderAnimateTimer.Tick += (a, c) =>
                {
                    borderDashPos++;
                    // Wraps after two dash lengths. With a DashLength of 5 the phase runs 0 to 9
                    // and then returns to 0.
                    if (borderDashPos >= borderRender.DashLength * 2)
                    {
                        borderDashPos = 0;
                    }
                    UpdateWindowShow();
                };
            }

            borderAnimateTimer.Start();
        }

        /// <summary>
        /// Null-safe because the timer exists only if animation has ever started.
        /// </summary>
        private void StopAnimating()
        {
            borderAnimateTimer?.Stop();
        }

        #endregion


        #region zoom
        /// <summary>
        /// Mirrors of the view-model flags. isZoomFrozen stops the zoom rectangle from following
        /// the mouse, and showZoomTip goes false after 50 zoom ticks.
        /// </summary>
        private bool isZoomState, isZoomFrozen, showZoomTip;
        /// <summary>
        /// Empty means that no zoom rectangle has been computed yet; the next update then centres
        /// one on the mouse.
        /// </summary>
        private Rectangle zoomRect = Rectangle.Empty;
        private Point mousePosOnZoom;
        private System.Windows.Forms.Timer updateZoomRegionTimer;
        /// <summary>
        /// Counts 100 ms zoom ticks since zoom was turned on; 50 ticks is about 5 seconds of tip.
        /// </summary>
        private int zoomTickCount;
        #endregion



        #region bind REC events


        /// <summary>
        /// Called from the constructor; UnBindRecEvents undoes it on stop, on error and on close.
        /// </summary>
        private void BindRecEvents()
        {
            Rec.onStart += OnRecStart;
            Rec.onError += OnRecError;
            Rec.onPaused += OnRecPaused;
            Rec.onResume += OnRecResume;
            Rec.onStopping += OnRecStopping;
        }

        /// <summary>
        /// Reached from stop, error and close, so it can run more than once for one form.
        /// </summary>
        private void UnBindRecEvents()
        {
            Rec.RegionResetCallBack -= OnRecRegionReset;
            Rec.RegionDrawCallBack -= OnRecRecRegionDraw;

            Rec.onStart -= OnRecStart;
            Rec.onError -= OnRecError;
            Rec.onPaused -= OnRecPaused;
            Rec.onResume -= OnRecResume;
            Rec.onStopping -= OnRecStopping;
        }

        /// <summary>
        /// Blocks the calling thread for 10 ms after clearing the flag.
        /// </summary>
        private void OnRecRegionReset()
        {
            canRegionDraw = false;
            System.Threading.Thread.Sleep(10);
        }

        private void OnRecRecRegionDraw(int left, int top, int width, int height)
        {
            drawRegion = new Rectangle(left, top, width, height);
            canRegionDraw = true;

            System.Threading.Thread.Sleep(10);
        }

        /// <summary>
        /// Recording stopped.
        /// </summary>
        /// <param name="sessionID"></param>
        /// <param name="stopType"></param>
        /// <param name="outputFile"></param>
        /// <param name="millisecond"></param>
        private void OnRecStopping(string sessionID, enumRecStopType stopType, string outputFile, long millisecond)
        {
            log.DebugFormat("OnRecStopping {0}, {1}, {2}.", sessionID, stopType, outputFile);
            // Teardown order: unbind first so that no further Rec events reach the form, then
            // clear the zoom state, stop the animation and window tracking, then close.
            this.SafeBeginInvokeCallback(() =>
            {
                UnBindRecEvents();

                updateZoomRegionTimer?.Stop();
                zoomRect = Rectangle.Empty;

                StopAnimating();
                // Passing 0 stops the window-follow timer.
                SetMonitorWindow(0);
                DoClose();
            });
        }

        /// <summary>
        /// Recording resume.
        /// </summary>
        /// <param name="identify"></param>
        private void OnRecResume(string identify)
        {
            log.DebugFormat("OnRecResume: {0}", identify);
            // The animation restarts only if ShowAnimatingBorder is set; OnRecPaused stops it.
            this.SafeInvokeCallback(() =>
            {
                if (ShowAnimatingBorder)
                {
                    StartAnimating();
                }
            });
        }

        /// <summary>
        /// Recording paused
        /// </summary>
        /// <param name="identify"></param>
        private void OnRecPaused(string identify, long millisecond)
        {
            log.DebugFormat("OnRecPaused: {0}, {1}.", identify, millisecond);
            this.SafeInvokeCallback(() =>
            {
                StopAnimating();
            });
        }

        /// <summary>
        /// Recording error
        /// </summary>
        /// <param name="identify"></param>
        /// <param name="erroCode"></param>
        /// <param name="message"></param>
        private void OnRecError(string identify, enumErrorCode erroCode, string message)
        {
            log.DebugFormat("OnRecError: {0}, {1}, {2}.", identify, erroCode, message);
            // The same teardown as on stopping, except that zoomRect is left as it is.
            this.SafeInvokeCallback(() =>
            {
                updateZoomRegionTimer?.Stop();

                UnBindRecEvents();
                StopAnimating();
                SetMonitorWindow(0);
                DoClose();
            });
        }

        /// <summary>
        /// Recording started
        /// </summary>
        /// <param name="identify"></param>
        private void OnRecStart(string identify)
        {
            log.DebugFormat("OnRecStart {0}.", identify);
            this.SafeInvokeCallback(() =>
            {
                // The move cursor is shown only when moving is allowed; OnMouseDown still checks
                // the record type and setting.
                Cursor = CanMoveRegion ? Cursors.SizeAll : Cursors.Arrow;

                if (ShowAnimatingBorder)
                {
                    StartAnimating();
                }
            });
        }
        #endregion

        #region viewmodel change
        /// <summary>
        /// viewmodel属性值改变时，UI做相应改动
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnVMPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                // Turning zoom on creates the 100 ms timer once, resets the tip tick count, shows
                // the tip and writes false to the ShowRecZoomTip setting.
                case nameof(vm.IsZoomState):
                    {
                        isZoomState = vm.IsZoomState;
                        if (isZoomState)
                        {
                            if (updateZoomRegionTimer == null)
                            {
                                updateZoomRegionTimer = new System.Windows.Forms.Timer { Interval = 100 };
                                updateZoomRegionTimer.Tick += OnMouseMoveUpdateRegion;
                            }
                            zoomTickCount = 0;
                            updateZoomRegionTimer.Start();
                            mousePosOnZoom = System.Windows.Forms.Control.MousePosition;
                            AppSettings.ShowRecZoomTip = false;
                            showZoomTip = true;
                            UpdateWindowShow();
                        }
                        else
                        {
                            zoomRect = Rectangle.Empty;
                            isZoomFrozen = false;
                            // The recorder is reset to the full region only if the zoom timer
                            // exists, that is, if zoom was ever turned on.
                            if (updateZoomRegionTimer != null)
                            {
                                updateZoomRegionTimer.Stop();
                                RestoreRecRect(true);
                            }
                        }
                        // The form's transparency follows the zoom state in both directions.
                        SetTransparent(isZoomState);
                        UpdateWindowShow();
                        break;
                    }
                case nameof(vm.IsZoomFrozen):
                    {
                        isZoomFrozen = vm.IsZoomFrozen;
                        // Freezing stops the timer so the rectangle stays put. Unfreezing restarts
                        // it only while zoom is still on.
                        if (vm.IsZoomFrozen)
                        {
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
                    }
            }
        }

        private void OnVMUIRecOptionsPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(vm.UIRecOptions.Editing):
                    {
                        // Transparent while editing, or whenever the region cannot be moved.
                        SetTransparent(vm.UIRecOptions.Editing || !CanMoveRegion);
                        break;
                    }
                case nameof(vm.UIRecOptions.IsInWhiteBoard):
                    {
                        //白板模式下更新录制区域为全屏的历史区域
                        if (UIRecOptions.Instance.IsInWhiteBoard)
                        {
                            // Entering the whiteboard records the full region; leaving it goes
                            // back to the zoom rectangle if one exists, otherwise the recorder
                            // keeps the full region.
                            ZoomChangeRegion(RecRegion);
                        }
                        else if (!zoomRect.IsEmpty)
                        {
                            ZoomChangeRegion(zoomRect);
                        }
                        UpdateWindowShow();
                        break;
                    }
            }
        }
        #endregion

        #region 缩放录制Zoom Record
        private void UpdateZoomRegion()
        {
            // Does nothing while zoom is off, frozen, or in whiteboard mode, so the last zoom
            // rectangle stays.
            if (!isZoomState || isZoomFrozen || UIRecOptions.Instance.IsInWhiteBoard)
            {
                return;
            }

            // Clamps the configured ratio to 0.25..0.75 of the region size.
            var ratio = Math.Max(0.25f, Math.Min(0.75f, AppSettings.RecZoomRatio));
            // 高度和宽度需要为偶数，否则RTMP推流时视频帧会裁剪一行像素，导致推流图像出现问题
            var zoomSize = new SizeF(recRegion.Width * ratio, recRegion.Height * ratio).ToSize();
            // Rounds each side down to an even number. A 1366x768 region at 0.5 gives 683x384,
            // which becomes 682x384.
            zoomSize.Width = zoomSize.Width / 2 * 2;
            zoomSize.Height = zoomSize.Height / 2 * 2;

            // Too small a zoom size leaves zoomRect unchanged.
            if (zoomSize.Width < 100 || zoomSize.Height < 100)
            {
                // minimal zoom region
                return;
            }

            var mousePos = Control.MousePosition;

            Point offsetLocation;
            if (zoomRect.IsEmpty)
            {
                // The first rectangle is centred on the mouse; the clamp below keeps it inside the
                // region.
                offsetLocation = new Point(mousePos.X - zoomSize.Width / 2, mousePos.Y - zoomSize.Height / 2);
            }
            else
            {
                // Afterwards the box moves only when the mouse leaves its middle half. With a
                // width of 400 and X = 200, a mouse at X 250 is 50 < 100 in, so X becomes 150. A
                // mouse at 520 is 320 > 300 in, so X becomes 220.
                offsetLocation = zoomRect.Location;
                if (mousePos.X > recRegion.Left && mousePos.X < recRegion.Right)
                {
                    if (mousePos.X - zoomRect.X < zoomSize.Width / 4)
                    {
                        offsetLocation.X = mousePos.X - zoomSize.Width / 4;
                    }
                    else if (mousePos.X - zoomRect.X > zoomSize.Width / 4 * 3)
                    {
                        offsetLocation.X = mousePos.X - zoomSize.Width / 4 * 3;
                    }
                }
                else if (mousePos.X <= recRegion.Left)
                {
                    // A mouse outside the region pins the box to that edge.
                    offsetLocation.X = recRegion.Left;
                }
                else
                {
                    offsetLocation.X = recRegion.Right - zoomSize.Width;
                }

                if (mousePos.Y > recRegion.Top && mousePos.Y < recRegion.Bottom)
                {
                    if (mousePos.Y - zoomRect.Y < zoomSize.Height / 4)
                    {
                        offsetLocation.Y = mousePos.Y - zoomSize.Height / 4;
                    }
                    else if (mousePos.Y - zoomRect.Y > zoomSize.Height / 4 * 3)
                    {
                        offsetLocation.Y = mousePos.Y - zoomSize.Height / 4 * 3;
                    }
                }
                else if (mousePos.Y <= recRegion.Top)
                {
                    offsetLocation.Y = recRegion.Top;
                }
                else
                {
                    offsetLocation.Y = recRegion.Bottom - zoomSize.Height;
                }
            }

            // Final clamp so the zoom rectangle always lies inside the recorded region.
            offsetLocation.X = Math.Max(recRegion.Left, Math.Min(offsetLocation.X, recRegion.Right - zoomSize.Width));
            offsetLocation.Y = Math.Max(recRegion.Top, Math.Min(offsetLocation.Y, recRegion.Bottom - zoomSize.Height));

            var newZoomRect = new Rectangle(offsetLocation, zoomSize);

            // The recorder is told, and the form redrawn, only when the rectangle actually
            // changed.
            if (newZoomRect != zoomRect)
            {
                zoomRect = newZoomRect;
                ZoomChangeRegion(zoomRect);
                UpdateWindowShow();
            }
        }

        private void OnMouseMoveUpdateRegion(object sender, EventArgs e)
        {
            zoomTickCount++;
            // Hides the tip after 50 ticks; updating continues.
            if (zoomTickCount >= 50)
            {
                showZoomTip = false;
            }
            UpdateZoomRegion();
        }
        #endregion

        /// <summary>
        /// Always clears zoomRect. Only a true argument also resets the recorder to the full
        /// region; OnLoad passes false.
        /// </summary>
        private void RestoreRecRect(bool needChangeZoom)
        {
            log.InfoFormat("Restore zoom！");
            zoomRect = Rectangle.Empty;

            if (needChangeZoom)
            {
                ZoomChangeRegion(RecRegion);
            }
        }

        private bool HotkeyValid(string hotkey)
        {
            // Null, empty and the literal "None" all count as no hotkey.
            return !string.IsNullOrEmpty(hotkey) && hotkey != "None";
        }

        /// <summary>
        /// Builds the zoom and freeze hotkey hints, separated by four spaces. The result is empty
        /// when neither hotkey is valid.
        /// </summary>
        private string GetZoomTipText()
        {
            var tipText = new System.Text.StringBuilder();
            if (HotkeyValid(AppSettings.HotkeyRecZoom))
            {
                tipText.Append(Localization.Localization.Get("TurnOnOff"));
                tipText.Append(" ");
                tipText.Append(AppSettings.HotkeyRecZoom);
            }
            if (HotkeyValid(AppSettings.HotkeyRecZoomFrozen))
            {
                tipText.Append("    ");
                tipText.Append(Localization.Localization.Get("LockUnlock"));
                tipText.Append(" ");
                tipText.Append(AppSettings.HotkeyRecZoomFrozen);
            }
            return tipText.ToString();
        }
    }
}
