/*
 * Keeps the on-screen recording frame in step with the shared UIRecOptions region and decides when
 * the frame is shown. A region arrives either from the view through UpdateRegion in DIPs or from
 * UIRecOptions in device pixels. Both paths land in SelectedRegion, whose change handler writes
 * the value back to UIRecOptions and then, on the UI thread, rebuilds ShowRegion and passes the
 * previous frame to OnShowRegionChanged. SetUp must be called before option changes are seen,
 * because the constructor only builds the timers. A 400 ms timer makes the frame blink once, and a
 * 20 ms timer, which runs in Window mode, copies the locked window's bounds into the options until
 * that window is no longer valid.
 */
using System;
using GalaSoft.MvvmLight;
using System.Windows;
using Zenvitor.ScreenRecorderPro3.Models;
using System.Drawing;
using Zenvitor.ScreenRecorderPro3.Helpers;
using MvvmDialogs;
using System.Timers;
using Zenvitor.Utils.ScreenshotLight;
using System.ComponentModel;
using log4net;
using Application = System.Windows.Application;
using Brushes = System.Windows.Media.Brushes;
using Cursor = System.Windows.Input.Cursor;
using WindowDetails = Zenvitor.Utils.ScreenshotLight.WindowDetails;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    public class RecRegionViewModel : ViewModelBase
    {
        ILog log = LogManager.GetLogger(typeof(RecRegionViewModel));

        public const int Margin = 3;

        /// <summary>
        /// Region in device pixels. It starts empty, so the first non-empty assignment counts as a
        /// change and reaches OnSelectedRegionChanged.
        /// </summary>
        Rectangle selectedRegion = Rectangle.Empty;

        /// <summary>
        /// 待显示的区域（单位：DIP）
        /// </summary>
        Rect _ShowRegion;

        double _ShowRegionLeft;

        /// <summary>
        /// 是否显示
        /// </summary>
        bool _Visible;

        /// <summary>
        /// 显示锁定窗口提示
        /// </summary>
        bool _ShowLockWindowTip;

        /// <summary>
        /// 置顶
        /// </summary>
        bool _TopMost;

        /// <summary>
        /// 桌面窗口（虚拟桌面，一般情况下是最后一个窗口）
        /// 
        /// 锁定到桌面意味着也许会录制到桌面图标、动画（如果系统支持的话）。
        /// </summary>
        WindowDetails _Desktop;

        /// <summary>
        /// Created on the first UpdateSelfVisible and never cleared here, so the dialog is created
        /// and RegionFloat registered once.
        /// </summary>
        IWindow _Window;

        Timer flickerTimer;

        Timer lockedWindowTimer;

        /// <summary>
        /// True while the view reports a pressed mouse. It keeps the frame visible even though
        /// UpdateMouseType hides the main window for the drag.
        /// </summary>
        bool mouseIsDown;

        /// <summary>
        /// Main window visibility captured at mouse down, so mouse up can decide whether to show
        /// the window again.
        /// </summary>
        bool mainWindowVisibleBefore;

        public RecRegionViewModel()
        {
            // These System.Timers timers repeat until stopped, so each tick handler stops its own
            // timer when it should not fire again.
            this.flickerTimer = new Timer()
            {
                Interval = 400
            };
            this.flickerTimer.Elapsed += OnFlickerTimerTick;
            lockedWindowTimer = new Timer()
            {
                Interval = 20
            };
            lockedWindowTimer.Elapsed += OnLockedWindowTimerTick;
        }

        public Rectangle SelectedRegion
        {
            get
            {
                return selectedRegion;
            }
            private set
            {
                // Equal rectangles are ignored. This ends the exchange between this setter and the
                // UIRecOptions change handler once both hold the same value.
                if (selectedRegion != value)
                {
                    var oldValue = selectedRegion;
                    selectedRegion = value;
                    this.RaisePropertyChanged(nameof(SelectedRegion));
                    this.OnSelectedRegionChanged(oldValue, this.selectedRegion);
                }
            }
        }

        /// <summary>
        /// The setter raises no PropertyChanged, so views learn of a new frame only through
        /// OnShowRegionChanged.
        /// </summary>
        public System.Windows.Rect ShowRegion
        {
            get
            {
                return _ShowRegion;
            }
            private set
            {
                _ShowRegion = value;
            }
        }

        /// <summary>
        /// Receives the frame's previous DIP rectangle; the new one is already in ShowRegion when
        /// it runs.
        /// </summary>
        public Action<Rect> OnShowRegionChanged
        {
            get; set;
        }

        public double ShowRegionLeft
        {
            get { return _ShowRegionLeft; }
            private set
            {
                _ShowRegionLeft = value;
                this.RaisePropertyChanged(nameof(ShowRegionLeft));
            }
        }

        public Action<bool> VisibleChanged
        {
            get; set;
        }

        public Action Close
        {
            get; set;
        }

        /// <summary>
        /// 是否显示
        /// </summary>
        public bool Visible {
            get { return _Visible; }
            set
            {
                if (_Visible != value)
                {
                    _Visible = value;
                    this.RaisePropertyChanged(nameof(Visible));
                }
            }
        }

        /// <summary>
        /// 显示锁定窗口提示
        /// </summary>
        public bool ShowLockWindowTip
        {
            get { return _ShowLockWindowTip; }
            set {
                if (_ShowLockWindowTip != value)
                {
                    _ShowLockWindowTip = value;
                    this.RaisePropertyChanged(nameof(ShowLockWindowTip));
                }
            }
        }

        /// <summary>
        /// 置顶
        /// </summary>
        public bool TopMost {
            get { return _TopMost; }
            set {
                if (_TopMost != value)
                {
                    _TopMost = value;
                    this.RaisePropertyChanged(nameof(TopMost));
                }
            }
        }

        public bool IsFullScreen
        {
            get {
                // Position is ignored, so a custom region whose size equals the combined screen
                // bounds counts as full screen even when it is offset.
                return UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Fullscreen || (UIRecOptions.SelectedRegion.Size == ScreenHelper.GetAllScreenBounds().Size);
            }
        }

        /// <summary>
        /// 桌面窗口（虚拟桌面，一般情况下是最后一个窗口）
        /// 
        /// 锁定到桌面意味着也许会录制到桌面图标、动画（如果系统支持的话）。
        /// </summary>
        public WindowDetails Desktop {
            get
            {
                // The result of GetDesktopWindow is not stored, so each read while the field is
                // null calls it again.
                if (this._Desktop == null)
                {
                    return WindowDetails.GetDesktopWindow();
                }
                else
                {
                    return this._Desktop;
                }
            }
        }

        UIRecOptions UIRecOptions { get { return UIRecOptions.Instance; } }

        /// <summary>
        /// Must run once after construction; each extra call would subscribe every handler again.
        /// </summary>
        public void SetUp()
        {
            UIRecOptions.PropertyChanged += OnUIRecOptionsPropertyChanged;
            UIRecOptions.BeginSelectRegion += OnOnUIRecOptionsBeginSelectRegion;
            UIRecOptions.EndSelectRegion += OnUIRecOptionsEndSelectRegion;
        }

        /// <summary>
        /// 因改变大小而闪烁
        /// </summary>
        public void Flicker()
        {
            // The frame is hidden now, and OnFlickerTimerTick shows it again about 400 ms later.
            this.Visible = false;
            this.flickerTimer.Start();
        }

        public void UpdateMouseType(bool isMouseDown)
        {
            this.mouseIsDown = isMouseDown;

            // On press, the main window and the floating size dialog are hidden for the length of
            // the drag.
            if (this.mouseIsDown)
            {
                this.mainWindowVisibleBefore = MainWindow.Instance.IsVisible;
                MainWindow.Instance.Visibility = Visibility.Hidden;

                if (ViewModelLocator.Instance.RegionFloat.IsShow)
                {
                    SelectRegionFloatDialogHelper.Hide();
                }
            }
            else
            {
                // On release, the main window comes back whenever no recording is running; during
                // a recording it comes back only if it was visible at press time.
                if (this.mainWindowVisibleBefore || RecordManager.IsRecording == false)
                {
                    MainWindow.Instance.Visibility = Visibility.Visible;
                }
            }
        }

        public void UpdateRegion(Rect showRectangle)
        {
            // ShowRegion takes the raw DIP value first. If the pixel rectangle below changes,
            // UpdateShowRect overwrites it with the value converted back from pixels; otherwise
            // this raw value stays.
            ShowRegion = showRectangle;
            // Each DIP value is converted and then truncated toward zero by the int cast, so a
            // converted 150.75 becomes 150.
            this.SelectedRegion = new Rectangle()
            {
                Location = new System.Drawing.Point((int)(CoordinateHelper.ToDeviceDependent(showRectangle.Left)), (int)(CoordinateHelper.ToDeviceDependent(showRectangle.Top))),
                Size = new System.Drawing.Size((int)(CoordinateHelper.ToDeviceDependent(showRectangle.Width)), (int)(CoordinateHelper.ToDeviceDependent(showRectangle.Height))),
            };
        }

        /// <summary>
        /// True only while OnLockedWindowTimerTick writes the window bounds, so
        /// OnSelectedRegionChanged does not write that region back into UIRecOptions.
        /// </summary>
        bool updatingWindow = false;

        public void UpdateVisible()
        {
            this.UpdateSelfVisible();
        }

        void UpdateSelfVisible()
        {
            // The first call creates and shows the dialog and hooks the floating dialog to
            // VisibleChanged. _Window then stays set, so this happens once.
            if (_Window == null)
            {
                this.log.Info("RecRegionDialog show.");
                _Window = RecRegionDialogHelper.Show(ViewModelLocator.Instance.Main);
                ViewModelLocator.Instance.RegionFloat.RegisterMethod();
            }

            // Checks run in order and the first match wins. Every branch, including the last,
            // invokes VisibleChanged even when Visible did not change, so listeners reapply the
            // result on each call.
            if (ViewModelLocator.Instance.Main.MainRecControl.IsModeSelectPage)
            {
                this.Visible = false;
                this.VisibleChanged?.Invoke(this.Visible);
                return;
            }
            // In Window mode the frame shows only while the lock-window tip is on.
            if (UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.Window &&
                this.ShowLockWindowTip == false)
            {
                this.Visible = false;
                this.VisibleChanged?.Invoke(this.Visible);
            }
            else if (UIRecOptions.Instance.RecordRegionEnabled == false
                || RecordManager.IsRecording == true
                || RecordManager.RecordingType != RecordType.Vedio
                || UIRecOptions.GameModeOn == true
                || (UIRecOptions.Instance.RegionMode != RecordModel.SupportedRegionMode.Custom
                && UIRecOptions.Instance.RegionMode != RecordModel.SupportedRegionMode.FixedSize
                && UIRecOptions.Instance.RegionMode != RecordModel.SupportedRegionMode.Window
                && UIRecOptions.Instance.RegionMode != RecordModel.SupportedRegionMode.Fullscreen))
            {
                // Any of these hides the frame: recording disabled or already running, a recording
                // type other than Vedio, game mode, or a region mode outside the four listed.
                this.Visible = false;
                this.VisibleChanged?.Invoke(this.Visible);
            }
            else if (this.mouseIsDown == false
                    && ViewModelLocator.Instance.Main.WindowVisibility != Visibility.Visible)
            {
                // Reached when the main window is hidden and no drag is in progress. During a drag
                // UpdateMouseType hides the main window, and mouseIsDown keeps the frame up.
                this.Visible = false;
                this.VisibleChanged?.Invoke(this.Visible);
            }
            else if (ViewModelLocator.Instance.Main.WindowState == WindowState.Minimized
                     && UIRecOptions.IsRecording == false
                     && UIRecOptions.Editing == false)
            {
                // A minimized main window hides the frame unless a recording or an edit is
                // running.
                this.Visible = false;
                this.VisibleChanged?.Invoke(this.Visible);
            }
            else
            {
                this.Visible = true;
                this.VisibleChanged?.Invoke(this.Visible);
                
            }
        }

        void OnUIRecOptionsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "RegionMode":
                    // Polling runs only in Window mode, and leaving that mode clears the lock tip.
                    // TopMost then follows the tip, so the frame stays on top only while the tip
                    // shows.
                    lockedWindowTimer.Enabled = UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.Window;
                    if (UIRecOptions.Instance.RegionMode != RecordModel.SupportedRegionMode.Window)
                    {
                        this.ShowLockWindowTip = false;
                    }
                    this.TopMost = this.ShowLockWindowTip;
                    UpdateSelfVisible();
                    break;
                case "RecordRegionEnabled":
                    UpdateSelfVisible();
                    break;
                case "GameModeOn":
                    UpdateSelfVisible();
                    break;
                case "SelectedRegion":
                    // A value is copied only when it differs, so the options and this model stop
                    // echoing the same region to each other.
                    if (SelectedRegion != UIRecOptions.SelectedRegion)
                    {
                        SelectedRegion = UIRecOptions.SelectedRegion;
                    }
                    break;
            }
        }

        void OnOnUIRecOptionsBeginSelectRegion()
        {
            // The frame is hidden while an interactive selection runs.
            this.Visible = false;
        }

        void OnUIRecOptionsEndSelectRegion()
        {
            // The frame is shown again with whatever region UIRecOptions now holds. That is the
            // earlier region when the selection returned an empty size.
            this.Visible = true;
            this.SelectedRegion = UIRecOptions.Instance.SelectedRegion;
        }

        void OnSelectedRegionChanged(Rectangle oldValue, Rectangle newValue)
        {
            // Skipped during a locked-window tick, because that tick's write to UIRecOptions is
            // what caused this change.
            if (!updatingWindow)
            {
                UIRecOptions.Instance.SelectedRegion = this.SelectedRegion;
            }
            // The locked-window poll gets here on a pool thread; the frame is moved on the UI thread.
            Application.Current?.Dispatcher?.Invoke(() => this.UpdateShowRect(oldValue, newValue));
        }

        /// <summary>
        /// Both rectangles are rebuilt from pixels: the new one becomes ShowRegion and the old one
        /// goes to OnShowRegionChanged.
        /// </summary>
        void UpdateShowRect(Rectangle oldValue, Rectangle newValue)
        {
            ShowRegion = new Rect()
            {
                Location = new System.Windows.Point(CoordinateHelper.ToDeviceIndependent((double)newValue.Left), CoordinateHelper.ToDeviceIndependent((double)newValue.Top)),
                Size = new System.Windows.Size(CoordinateHelper.ToDeviceIndependent((double)newValue.Width), CoordinateHelper.ToDeviceIndependent((double)newValue.Height))
            };
            var oldShowRegion = new Rect()
            {
                Location = new System.Windows.Point(CoordinateHelper.ToDeviceIndependent((double)oldValue.Left), CoordinateHelper.ToDeviceIndependent((double)oldValue.Top)),
                Size = new System.Windows.Size(CoordinateHelper.ToDeviceIndependent((double)oldValue.Width), CoordinateHelper.ToDeviceIndependent((double)oldValue.Height))
            };
            this.OnShowRegionChanged?.Invoke(oldShowRegion);
            return;
        }

        void OnFlickerTimerTick(object sender, ElapsedEventArgs e)
        {
            // Stopping first makes the blink one-shot, since the timer otherwise repeats.
            this.flickerTimer.Stop();
            this.Visible = true;
        }

        void OnLockedWindowTimerTick(object sender, ElapsedEventArgs e)
        {
            // The timer stops itself when Window mode ends or the window is no longer valid. Only
            // a later RegionMode change turns it on again.
            if (UIRecOptions.Instance.RegionMode != RecordModel.SupportedRegionMode.Window)
            {
                this.lockedWindowTimer.Stop();
                return;
            }
            if (!WindowHelper.IsWindowValidForRecording(UIRecOptions.Instance.SelectedWindow))
            {
                this.lockedWindowTimer.Stop();
                return;
            }
            // Every 20 ms the current window bounds are written into the options whether or not
            // they moved, and RegionMode is set to Window again.
            var sizeInfo = WindowHelper.GetWindowRect(UIRecOptions.Instance.SelectedWindow);
            this.updatingWindow = true;
            // finally clears the flag even if a setter throws, so later changes still reach
            // UIRecOptions.
            try
            {
                UIRecOptions.Instance.SelectedRegion = sizeInfo;
                UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Window;
            }
            finally
            {
                this.updatingWindow = false;
            }
        }
    }
}
