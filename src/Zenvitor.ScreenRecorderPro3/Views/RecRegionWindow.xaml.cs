/*
 * Shows a desktop-sized overlay that draws the recording region as rectRec and lets the user move
 * or resize it with the mouse. rectRec is larger than the region by rectRecDash's margins on each
 * side. The window is click-through by default. A 50 ms timer polls the cursor and makes the
 * window take clicks only while the cursor is on the border band or on mouseMiddle, or while a
 * button is held. Mouse down snapshots the rectangle and pointer, mouse move recomputes and clamps
 * margin and size, and mouse up converts back to desktop coordinates for the view model, which
 * drives layout and polling through delegates set in the constructor.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.Utils.ScreenshotLight;
using Zenvitor.Utils.WinAPI;
using log4net;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Timers;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media.Effects;
using System.Windows.Shell;
using DrawingPoint = System.Drawing.Point;
using Rectangle = System.Drawing.Rectangle;
using WindowsPoint = System.Windows.Point;
using System.CodeDom.Compiler;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.TextFormatting;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// RecRegionWindow.xaml 的交互逻辑
    /// </summary>
    public partial class RecRegionWindow

    {
        /// <summary>
        /// Index and style bit that OnContentRendered uses with GetWindowLong and SetWindowLong to
        /// add the popup style.
        /// </summary>
        private const int GWL_STYLE = -16;
        private const uint WS_POPUP = 0x80000000;

        private ILog log = LogManager.GetLogger(typeof(RecRegionWindow));
        /// <summary>
        /// Taken from DataContext in the constructor; supplies ShowRegion and IsFullScreen and
        /// receives the final region on mouse up.
        /// </summary>
        private RecRegionViewModel vm;
        /// <summary>
        /// Chooses between the WindowChrome glass setup plus the style hook, and plain
        /// AllowsTransparency.
        /// </summary>
        private bool isWin10;
        /// <summary>
        /// Desktop window whose rectangle, in device-independent units, becomes desktopRect: the
        /// window's own bounds and the origin that region coordinates are shifted by.
        /// </summary>
        private WindowDetails desktop;

        /// <summary>
        /// True between MouseDown and MouseUp; while set, MouseMove drags and the timer keeps the
        /// window taking clicks.
        /// </summary>
        private bool isMouseDown;
        /// <summary>
        /// Pointer at press in screen coordinates from PointToScreen; MouseMove subtracts it from
        /// the current screen point.
        /// </summary>
        private WindowsPoint mouseDownPoint;
        /// <summary>
        /// rectRec margin at press, i.e. its top-left in window coordinates; every drag step starts
        /// from this snapshot, not from the previous step.
        /// </summary>
        private WindowsPoint mouseDownLocation;
        /// <summary>
        /// rectRec size at press, truncated to whole units, stored as X = width and Y = height.
        /// </summary>
        private WindowsPoint mouseDownSize;
        private Rectangle mouseDownScreenBounds;
        /// <summary>
        /// Desktop bounds in device-independent units; its X and Y convert between desktop
        /// coordinates and rectRec margins.
        /// </summary>
        private Rect desktopRect = new Rect(0, 0, 0, 0);

        /// <summary>
        /// Static, so every instance of this window shares one lock; it guards the isHit
        /// check-and-write in SetTransparent and SetNotTransparent.
        /// </summary>
        private static object hitLock = new object();
        /// <summary>
        /// Taken by OnShowRegionChanged around its relayout.
        /// </summary>
        private static object animationLock = new object();
        /// <summary>
        /// 是否接受鼠标点击
        /// </summary>
        private bool isHit = true;
        /// <summary>
        /// 鼠标手势
        /// </summary>
        private ResizeDirection mouseType;


        /// <summary>
        /// 鼠标操作类型，大小和移动
        /// </summary>
        private MoveType moveType;

        /// <summary>
        /// 按下时的鼠标操作类型
        /// </summary>
        private MoveType mouseDownType;

        /// <summary>
        /// 获取句柄
        /// </summary>
        private HwndSource hwndSource;
        /// <summary>
        /// Native handle set in SourceInitialized and, on the Win10 path, refreshed by the hook on
        /// each message; every style read and write uses it.
        /// </summary>
        private IntPtr handle;
        /// <summary>
        /// Opposite edges and diagonally opposite corners share a cursor. It is indexed only when
        /// moveType is Size, and each UpdateCursor branch that sets Size also sets mouseType to a
        /// key present here.
        /// </summary>
        private Dictionary<ResizeDirection, Cursor> cursors = new Dictionary<ResizeDirection, Cursor>
        {
            {ResizeDirection.Top, Cursors.SizeNS},
            {ResizeDirection.Bottom, Cursors.SizeNS},
            {ResizeDirection.Left, Cursors.SizeWE},
            {ResizeDirection.Right, Cursors.SizeWE},
            {ResizeDirection.TopLeft, Cursors.SizeNWSE},
            {ResizeDirection.BottomRight, Cursors.SizeNWSE},
            {ResizeDirection.TopRight, Cursors.SizeNESW},
            {ResizeDirection.BottomLeft, Cursors.SizeNESW},
        };

        /// <summary>
        /// 鼠标手势方向
        /// </summary>
        private enum ResizeDirection
        {
            /// <summary>
            /// Values start at 1, so the field's default of 0 matches no direction and no cursor
            /// entry.
            /// </summary>
            Left = 1,
            Right = 2,
            Top = 3,
            TopLeft = 4,
            TopRight = 5,
            Bottom = 6,
            BottomLeft = 7,
            BottomRight = 8,
        }

        /// <summary>
        /// 鼠标操作类型
        /// </summary>
        private enum MoveType
        {
            /// <summary>
            /// 无动作
            /// </summary>
            None,

            /// <summary>
            /// 改变大小
            /// </summary>
            Size,

            /// <summary>
            /// 改变位置
            /// </summary>
            Location,

        }

        /// <summary>
        /// Union of all screen bounds in device-independent units, set in Loaded; its Left and Top
        /// give the origin the bottom-right strip is shifted by.
        /// </summary>
        private Rectangle screenBounds;
        /// <summary>
        /// Strip at the bottom-right of the default screen, sized 4 by 28 after ToDeviceDependent.
        /// In full screen the timer lets clicks there pass through, even on the border band.
        /// </summary>
        private Rectangle rightBottomInScreenBounds;
        /// <summary>
        /// Created once in Loaded with a 50 ms interval; started and stopped by OnVisibleChanged
        /// and stopped in OnClosing.
        /// </summary>
        private Timer getMousePositionTimer;
        private bool newIn;
        private bool doAnimation;

        #region Hook

        /// <summary>
        /// Window procedure hook installed only on the Win10 path. For message 0x7C whose wParam
        /// equals GWL_EXSTYLE, it reads the STYLESTRUCT at lParam, ORs 0x00080000 into styleNew and
        /// writes it back. An extended-style change reported through that message, including the
        /// WS_EX_TRANSPARENT toggles, therefore keeps that bit set.
        /// </summary>
        IntPtr KeepLayeredStyleHook(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg == 0x7C && wParam == (IntPtr)User32.GWL_EXSTYLE)
            {
                var sty = (STYLESTRUCT)Marshal.PtrToStructure(lParam, typeof(STYLESTRUCT));
                sty.styleNew = sty.styleNew | (0x00080000);

                Marshal.StructureToPtr(sty, lParam, false);
                // Marks the message handled so WPF does not pass it on.
                handled = true;
            }

            // Re-reads the handle on every message, so the cached handle stays current for the
            // style calls.
            handle = new WindowInteropHelper(this).Handle;
            return IntPtr.Zero;
        }


        #endregion
        public RecRegionWindow()
        {
            // Wires mouse and lifecycle handlers, chooses the transparency setup, then sizes the
            // window to the desktop and places rectRec before the first layout.
            InitializeComponent();
            MouseDown += new MouseButtonEventHandler(RecRegionWindow_MouseDown);
            MouseUp += new MouseButtonEventHandler(RecRegionWindow_MouseUp);
            MouseMove += new System.Windows.Input.MouseEventHandler(RecRegionWindow_MouseMove);
            MouseLeave += new System.Windows.Input.MouseEventHandler(RecRegionWindow_MouseLeave);
            Loaded += RecRegionWindow_Loaded;

            SourceInitialized += new EventHandler(RecRegionWindow_SourceInitialized);
            isWin10 = AppSettings.IsWin10;
            // On Win10 a WindowChrome with a glass frame over the whole client area and no caption
            // or resize border is used, and SourceInitialized adds the style hook. Otherwise WPF
            // transparency is used; AllowsTransparency must be set before the native window
            // exists, which the constructor ensures.
            if (isWin10)
            {
                WindowChrome.SetWindowChrome(this, new WindowChrome
                {
                    GlassFrameThickness = new Thickness(-1),
                    CaptionHeight = 0,
                    ResizeBorderThickness = new Thickness(0)
                });
            }
            else
            {
                AllowsTransparency = true;
            }

            // vm is dereferenced right after the cast, so DataContext must already hold a
            // RecRegionViewModel when the constructor runs.
            vm = DataContext as RecRegionViewModel;
            // The view model calls these delegates to relayout the rectangle, start or stop
            // polling, and close this window.
            vm.OnShowRegionChanged = OnShowRegionChanged;
            vm.VisibleChanged = OnVisibleChanged;
            vm.Close = Close;
            desktop = vm?.Desktop ?? WindowDetails.GetDesktopWindow();
            // The window covers the desktop rectangle, so window coordinates equal desktop
            // coordinates minus desktopRect's Left and Top.
            desktopRect =
                Helpers.CoordinateHelper.ToDeviceIndependentRect(desktop.WindowRect);
            this.Width = desktopRect.Width;
            this.Height = desktopRect.Height;
            this.Left = desktopRect.Left;
            this.Top = desktopRect.Top;



            // This first placement uses ShowRegion as is, without dash margins or desktop offset;
            // Loaded replaces it through OnShowRegionChanged or LoadedAnimation.
            rectRec.Width = vm.ShowRegion.Width;
            rectRec.Height = vm.ShowRegion.Height;

            rectRec.Margin = new Thickness(vm.ShowRegion.Left, vm.ShowRegion.Top, 0, 0);


            // Each size change refreshes the edge lines and the size label.
            rectRec.SizeChanged += this.RectRec_SizeChanged;

            // Visibility changes on the locator's region view model and activation of MainWindow
            // both re-raise this overlay.
            RecRegionViewModel recRegin = ViewModelLocator.Instance.Main.RecRegin;
            recRegin.VisibleChanged += VisibleChanged;
            MainWindow.Instance.Activated += ActivateChanged;
        }

        /// <summary>
        /// Adds WS_POPUP after the first render. It relies on the handle cached in
        /// SourceInitialized, which is set on both the Win10 and the non-Win10 path.
        /// </summary>
        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);
            // Read-modify-write keeps the existing style bits and only adds WS_POPUP.
            var style = User32.GetWindowLong(handle, GWL_STYLE);
            style |= WS_POPUP;
            User32.SetWindowLong(handle, GWL_STYLE, style);
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            // Stops polling before the window closes; the timer is still null if Loaded never ran.
            getMousePositionTimer?.Stop();
            base.OnClosing(e);
        }

        private void VisibleChanged(bool visible)
        {
            // Setting Topmost true and then false raises the window above others without leaving
            // it topmost. The decision uses the window's own Visibility, not the argument.
            if (Visibility == Visibility.Visible)
            {
                this.Topmost = true;
                this.Topmost = false;
            }
        }

        private void ActivateChanged(object sender, EventArgs e)
        {
            // Same Topmost toggle, so the overlay is raised again whenever the main window
            // activates.
            if (Visibility == Visibility.Visible)
            {
                this.Topmost = true;
                this.Topmost = false;
            }
        }


        /// <summary>
        /// 设置当前窗体为not accept hit
        /// </summary>
        private void SetTransparent()
        {
            lock (hitLock)
            {
                // isHit records the last state written, so the native style is rewritten only when
                // the state changes; the timer calls this every 50 ms.
                if (isHit)
                {
                    // Adding WS_EX_TRANSPARENT lets mouse input pass through to the windows
                    // beneath.
                    uint st = User32.GetWindowLong(handle, User32.GWL_EXSTYLE);
                    User32.SetWindowLong(handle, User32.GWL_EXSTYLE, st | User32.WS_EX_TRANSPARENT);
                    isHit = false;
                }
            }
        }

        /// <summary>
        /// 设置当前窗体为accept hit
        /// </summary>
        private void SetNotTransparent()
        {
            lock (hitLock)
            {
                if (!isHit)
                {
                    // Clearing WS_EX_TRANSPARENT makes the window receive mouse input again.
                    uint st = User32.GetWindowLong(handle, User32.GWL_EXSTYLE);
                    User32.SetWindowLong(handle, User32.GWL_EXSTYLE, st & ~User32.WS_EX_TRANSPARENT);
                    isHit = true;
                }
            }
        }

        /// <summary>
        /// rectRec becomes the region grown by the dash margins. Its margin is the region's offset
        /// from the desktop origin, clamped to at least 0, minus the left or top dash margin.
        /// Example: dash margins of 2, desktop at (0,0) and region (100,50,400,300) give rectRec
        /// 404 x 304 at margin (98,48).
        /// </summary>
        private void OnShowRegionChanged(Rect oldView)
        {
            newIn = true;
            lock (animationLock)
            {

                // The dash is collapsed while the layout changes and shown again afterwards.
                rectRecDash.Visibility = Visibility.Collapsed;
                rectRec.Width = vm.ShowRegion.Width + rectRecDash.Margin.Left + rectRecDash.Margin.Right;
                rectRec.Height = vm.ShowRegion.Height + rectRecDash.Margin.Top + rectRecDash.Margin.Bottom;
                rectRec.Margin = new Thickness(Math.Max(0,vm.ShowRegion.Left - desktopRect.X) - rectRecDash.Margin.Left,
                    Math.Max(0, vm.ShowRegion.Top - desktopRect.Y) - rectRecDash.Margin.Top, 0, 0);
                rectRecDash.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// First-setup layout: same placement as OnShowRegionChanged but without the clamp to 0. A
        /// one-second storyboard then grows rectRecDashAnimation's Width and Height from 0 to the
        /// region size. On completion the animated element is hidden and the static dash is shown.
        /// </summary>
        private void LoadedAnimation(Rect newView)
        {
            doAnimation = true;
            rectRecDash.Visibility = Visibility.Collapsed;
            rectRec.Width = vm.ShowRegion.Width + rectRecDash.Margin.Left + rectRecDash.Margin.Right;
            rectRec.Height = vm.ShowRegion.Height + rectRecDash.Margin.Top + rectRecDash.Margin.Bottom;
            rectRec.Margin = new Thickness(vm.ShowRegion.Left - rectRecDash.Margin.Left - desktopRect.X,
                vm.ShowRegion.Top - rectRecDash.Margin.Top - desktopRect.Y, 0, 0);
            rectRecDashAnimation.Visibility = Visibility.Visible;
            DoubleAnimation doubleAnimation1 = new DoubleAnimation();
            doubleAnimation1.From = 0;
            doubleAnimation1.To = newView.Width;
            doubleAnimation1.Duration = new Duration(TimeSpan.FromSeconds(1));

            Storyboard storyboard = new Storyboard();
            Storyboard.SetTarget(doubleAnimation1, rectRecDashAnimation);
            Storyboard.SetTargetProperty(doubleAnimation1, new PropertyPath("Width"));
            DoubleAnimation doubleAnimation2 = new DoubleAnimation();
            doubleAnimation2.From = 0;
            doubleAnimation2.To = newView.Height;
            doubleAnimation2.Duration = new Duration(TimeSpan.FromSeconds(1));
            Storyboard.SetTarget(doubleAnimation2, rectRecDashAnimation);
            Storyboard.SetTargetProperty(doubleAnimation2, new PropertyPath("Height"));
            storyboard.Children.Add(doubleAnimation1);
            storyboard.Children.Add(doubleAnimation2);
            storyboard.Completed += (ss, ee) =>
           {
               rectRecDashAnimation.Visibility = Visibility.Hidden;
               rectRecDash.Visibility = Visibility.Visible;
               doAnimation = false;
           };
            storyboard.Begin();
        }

        /// <summary>
        /// The timer is null before Loaded, hence the null-conditional calls. Stop followed by
        /// Start restarts the interval from zero.
        /// </summary>
        private void OnVisibleChanged(bool visible)
        {
            if (visible)
            {
                getMousePositionTimer?.Stop();
                getMousePositionTimer?.Start();
            }
            else
            {
                getMousePositionTimer?.Stop();
            }
        }

        /// <summary>
        /// When rectRec reaches past a window edge by at least 1 unit, as it does once the dashed
        /// border sits on that edge, that edge's pair of lines gets a 2-unit margin on the same
        /// side. Otherwise their margins go back to 0. Example: a left margin of -2 gives line12
        /// and line32 a left margin of 2.
        /// </summary>
        private void RefreshCornersLocation()
        {
            if (rectRec.Margin.Left <= -1)
            {
                line12.Margin = line32.Margin = new Thickness(2, 0, 0, 0);
            }
            else
            {
                line12.Margin = line32.Margin = new Thickness(0);
            }
            if (rectRec.Margin.Top <= -1)
            {
                line11.Margin = line21.Margin = new Thickness(0, 2, 0, 0);
            }
            else
            {
                line11.Margin = line21.Margin = new Thickness(0);
            }
            if (rectRec.Margin.Left + rectRec.ActualWidth >= ActualWidth + 1)
            {
                line22.Margin = line42.Margin = new Thickness(0, 0, 2, 0);
            }
            else
            {
                line22.Margin = line42.Margin = new Thickness(0);
            }
            if (rectRec.Margin.Top + rectRec.ActualHeight >= ActualHeight + 1)
            {
                line31.Margin = line41.Margin = new Thickness(0, 0, 0, 2);
            }
            else
            {
                line31.Margin = line41.Margin = new Thickness(0);
            }
        }

        private void UpdateCursor(WindowsPoint pointInThis)
        {
            // Points are relative to rectRec's top-left and are tested against an 8-unit band:
            // corners before edges, first match wins. The left and top tests have no lower bound,
            // so points left of or above rectRec also count. Example, rectRec 200 x 100: (195,3)
            // is TopRight, (100,3) is Top, (100,50) is None.
            const int cursorOffset = 8;
            if (pointInThis.X <= cursorOffset && pointInThis.Y <= cursorOffset)
            {
                mouseType = ResizeDirection.TopLeft;
                moveType = MoveType.Size;
            }
            else if (pointInThis.X >= rectRec.ActualWidth - cursorOffset && pointInThis.X <= rectRec.ActualWidth && pointInThis.Y <= cursorOffset)
            {
                mouseType = ResizeDirection.TopRight;
                moveType = MoveType.Size;
            }
            else if (pointInThis.X <= cursorOffset && pointInThis.Y >= rectRec.ActualHeight - cursorOffset && pointInThis.Y <= rectRec.ActualHeight)
            {
                mouseType = ResizeDirection.BottomLeft;
                moveType = MoveType.Size;
            }
            else if (pointInThis.X >= rectRec.ActualWidth - cursorOffset && pointInThis.X <= rectRec.ActualWidth && pointInThis.Y >= rectRec.ActualHeight - cursorOffset && pointInThis.Y <= rectRec.ActualHeight)
            {
                mouseType = ResizeDirection.BottomRight;
                moveType = MoveType.Size;
            }
            else if (pointInThis.X <= cursorOffset)
            {
                mouseType = ResizeDirection.Left;
                moveType = MoveType.Size;
            }
            else if (pointInThis.Y <= cursorOffset)
            {
                mouseType = ResizeDirection.Top;
                moveType = MoveType.Size;
            }
            else if (pointInThis.X >= rectRec.ActualWidth - cursorOffset && pointInThis.X <= rectRec.ActualWidth)
            {
                mouseType = ResizeDirection.Right;
                moveType = MoveType.Size;
            }
            else if (pointInThis.Y >= rectRec.ActualHeight - cursorOffset && pointInThis.Y <= rectRec.ActualHeight)
            {
                mouseType = ResizeDirection.Bottom;
                moveType = MoveType.Size;
            }
            else
            {
                // This branch resets the cursor but leaves mouseType at its previous value.
                Cursor = Cursors.Arrow;
                moveType = MoveType.None;
            }
        }

        private void CorrectingRect(double l, double t, double w, double h)
        {
            if (l + w > screenBounds.Right + rectRecDash.Margin.Right)
                w = screenBounds.Right + rectRecDash.Margin.Right - l;
            if (t + h > screenBounds.Bottom + rectRecDash.Margin.Bottom)
                h = screenBounds.Bottom + rectRecDash.Margin.Bottom - t;
            if (l < screenBounds.Left - rectRecDash.Margin.Left)
            {
                double overshoot = screenBounds.Left - rectRecDash.Margin.Left - l;
                l = screenBounds.Left - rectRecDash.Margin.Left;
                w = w - overshoot;
            }
            if (t < screenBounds.Top - rectRecDash.Margin.Top)
            {
                double overshoot = screenBounds.Top - rectRecDash.Margin.Top - t;
                t = screenBounds.Top - rectRecDash.Margin.Top;
                h = h - overshoot;
            }
            rectRec.Width = w;
            rectRec.Height = h;
            rectRec.Margin = new Thickness(l, t, 0, 0);
        }
        private void RecRegionWindow_SourceInitialized(object sender, EventArgs e)
        {
            // Runs once the native window exists; caches the source and handle for every style
            // call, and on Win10 installs the hook.
            hwndSource = PresentationSource.FromVisual(sender as Visual) as HwndSource;
            handle = new WindowInteropHelper(this).Handle;
            if (isWin10)
            {
                ((HwndSource)PresentationSource.FromVisual(this)).AddHook(KeepLayeredStyleHook);
            }
        }

        private void RecRegionWindow_Loaded(object sender, RoutedEventArgs e)
        {
            log.Info("RecRegionDialog Loaded.");
            // Both the all-screens union and the default screen bounds are converted to
            // device-independent units.
            screenBounds =CoordinateHelper.ToDeviceIndependent(ScreenHelper.GetAllScreenBounds());
            var dsb = CoordinateHelper.ToDeviceIndependent(ScreenHelper.DefaultScreen.Bounds);

            // The strip sits at the default screen's right and bottom and is shifted by the
            // union's Left and Top to match window-relative cursor points. Example: union at
            // (0,0), a 1920 x 1080 default screen and sizes 4 and 28 after conversion give
            // (1916,1052,4,28).
            rightBottomInScreenBounds = new Rectangle(
                dsb.Right - CoordinateHelper.ToDeviceDependent(4) - screenBounds.Left,
                dsb.Bottom - CoordinateHelper.ToDeviceDependent(28) - screenBounds.Top,
                CoordinateHelper.ToDeviceDependent(4),
                CoordinateHelper.ToDeviceDependent(28));

            log.Info("defult Screen:" + dsb.ToString());
            // On first setup the region appears through the grow animation; otherwise it is laid
            // out directly.
            if (AppSettings.FirstSetUp)
            {
                LoadedAnimation(vm.ShowRegion);
            }
            else
            {
                OnShowRegionChanged(new Rect(0, 0, 0, 0));
            }


            // The window starts click-through; the timer then turns hits on over the border.
            SetTransparent();
            // Guarded so a repeated Loaded adds no second timer or Elapsed handler.
            if (getMousePositionTimer == null)
            {
                getMousePositionTimer = new Timer(50); //更改鼠标穿透状态。
                getMousePositionTimer.Elapsed += GetMousePositionTimer_Elapsed;
                getMousePositionTimer.Start();
            }
        }

        private void RecRegionWindow_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            // Leaving the window drops the hover-derived mode; an active drag uses mouseDownType
            // instead.
            moveType = MoveType.None;
        }

        private void RectRec_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // In full screen line42 is collapsed.
            if (vm.IsFullScreen)
            {
                line42.Visibility = Visibility.Collapsed;
            }
            else
            {
                line42.Visibility = Visibility.Visible;
            }
            RefreshCornersLocation();
            // The label shows the dashed region's size: rectRec's actual size minus both dash
            // margins, passed through ToDeviceDependent and truncated. Example: 404 wide with
            // margins of 2 is 400 before conversion.
            tipText.Text = string.Format("{0} x {1}", (int)(CoordinateHelper.ToDeviceDependent(rectRec.ActualWidth - rectRecDash.Margin.Left - rectRecDash.Margin.Right)),
                (int)(CoordinateHelper.ToDeviceDependent(rectRec.ActualHeight - rectRecDash.Margin.Top - rectRecDash.Margin.Bottom)));
        }
        private void RecRegionWindow_MouseDown(object sender, MouseButtonEventArgs e)
        {
            isMouseDown = true;
            // The mode is classified again at press so it matches the pointer now; a hit on
            // mouseMiddle overrides it to a move.
            UpdateCursor(e.GetPosition(rectRec));
            var posM = e.GetPosition(mouseMiddle);
            if (posM.X >= 0 && posM.X <= mouseMiddle.ActualWidth && posM.Y >= 0 && posM.Y <= mouseMiddle.ActualHeight)
            {
                Cursor = Cursors.Hand;
                moveType = MoveType.Location;
            }
            if (moveType == MoveType.Size)
            {
                Cursor = cursors[mouseType];
            }
            // Snapshot of pointer, margin and size that every MouseMove step is computed from.
            mouseDownPoint = this.PointToScreen(e.GetPosition(null));
            mouseDownLocation = new WindowsPoint(rectRec.Margin.Left, rectRec.Margin.Top);
            mouseDownSize = new WindowsPoint((int)rectRec.ActualWidth, (int)rectRec.ActualHeight);
            mouseDownScreenBounds = ScreenHelper.GetAllScreenBounds();
            // mouseDownType fixes the mode for the whole drag, while moveType can still change
            // through MouseLeave.
            mouseDownType = moveType;
            Console.WriteLine(mouseDownType.ToString());
            // Tells the view model a press is in progress; MouseUp sends false.
            vm.UpdateMouseType(isMouseDown);
            tipBorder.Visibility = Visibility.Visible;
            tipText.Text = string.Format("{0} x {1}", (int)(CoordinateHelper.ToDeviceDependent(rectRec.ActualWidth - rectRecDash.Margin.Left - rectRecDash.Margin.Right)),
                (int)(CoordinateHelper.ToDeviceDependent(rectRec.ActualHeight - rectRecDash.Margin.Top - rectRecDash.Margin.Bottom)));
            // Capture keeps MouseMove and MouseUp coming here when the pointer leaves the window
            // during a drag.
            this.CaptureMouse();
        }


        private void RecRegionWindow_MouseUp(object sender, MouseButtonEventArgs e)
        {
            isMouseDown = false;

            this.ReleaseMouseCapture();
            // The inverse of OnShowRegionChanged: add the dash margin and the desktop origin.
            // Example: margin (98,48), dash margins 2 and desktop at (0,0) give (100,50). The size
            // is rectRecDash's actual size.
            var x = rectRec.Margin.Left + rectRecDash.Margin.Left + desktopRect.X;
            var y = rectRec.Margin.Top + rectRecDash.Margin.Top + desktopRect.Y;
            var w = rectRecDash.ActualWidth;
            var h = rectRecDash.ActualHeight;
            vm?.UpdateRegion(new Rect
            {
                Location = new WindowsPoint(x, y),
                Size = new Size(w, h)
            });
            vm.UpdateMouseType(isMouseDown);
            tipBorder.Visibility = Visibility.Collapsed;
        }

        private void RecRegionWindow_MouseMove(object sender, System.Windows.Input.MouseEventArgs e)
        {
            WindowsPoint pMove = PointToScreen(e.GetPosition(null));
            WindowsPoint mousePosInThis = e.GetPosition(rectRec);

            // Hover: updates cursor and mode the same way MouseDown does, without starting a drag.
            if (!isMouseDown)
            {
                UpdateCursor(mousePosInThis);
                var posM = e.GetPosition(mouseMiddle);
                if (posM.X >= 0 && posM.X <= mouseMiddle.ActualWidth && posM.Y >= 0 && posM.Y <= mouseMiddle.ActualHeight)
                {
                    Cursor = Cursors.Hand;
                    moveType = MoveType.Location;
                }
                if (moveType == MoveType.Size)
                {
                    Cursor = cursors[mouseType];
                }
            }

            // Drag: the offset from the press point is applied to the snapshot according to the
            // mode fixed at press.
            if (isMouseDown && e.LeftButton == MouseButtonState.Pressed)
            {
                double presentX = mouseDownLocation.X;
                double presentY = mouseDownLocation.Y;
                double presentWidth = rectRec.ActualWidth;
                double presentHeight = rectRec.ActualHeight;

                // Both points are screen points, so only their difference is converted to
                // device-independent units.
                double xOffset = CoordinateHelper.ToDeviceIndependent(pMove.X - mouseDownPoint.X);
                double yOffset = CoordinateHelper.ToDeviceIndependent(pMove.Y - mouseDownPoint.Y);

                if (mouseDownType == MoveType.Location)
                {
                    presentX = mouseDownLocation.X + xOffset;
                    presentY = mouseDownLocation.Y + yOffset;
                    presentWidth = rectRec.ActualWidth;
                    presentHeight = rectRec.ActualHeight;
                }

                else if (mouseDownType == MoveType.Size)
                {
                    // A left or top edge shifts the origin by the offset and shrinks the size by
                    // the same amount; a right or bottom edge only changes the size. Example:
                    // pressed at (100,100) with size 300 x 200, TopLeft dragged by (-20,-10) gives
                    // origin (80,90) and size 320 x 210.
                    switch (mouseType)
                    {
                        case ResizeDirection.TopLeft:
                            presentX = mouseDownLocation.X + xOffset;
                            presentY = mouseDownLocation.Y + yOffset;
                            presentWidth = mouseDownSize.X - xOffset;
                            presentHeight = mouseDownSize.Y - yOffset;
                            break;

                        case ResizeDirection.TopRight:
                            presentX = mouseDownLocation.X;
                            presentY = mouseDownLocation.Y + yOffset;
                            presentWidth = mouseDownSize.X + xOffset;
                            presentHeight = mouseDownSize.Y - yOffset;
                            break;

                        case ResizeDirection.BottomLeft:
                            presentX = mouseDownLocation.X + xOffset;
                            presentY = mouseDownLocation.Y;
                            presentWidth = mouseDownSize.X - xOffset;
                            presentHeight = mouseDownSize.Y + yOffset;
                            break;

                        case ResizeDirection.BottomRight:
                            presentX = mouseDownLocation.X;
                            presentY = mouseDownLocation.Y;
                            presentWidth = mouseDownSize.X + xOffset;
                            presentHeight = mouseDownSize.Y + yOffset;
                            break;

                        case ResizeDirection.Left:
                            presentX = mouseDownLocation.X + xOffset;
                            presentY = mouseDownLocation.Y;
                            presentWidth = mouseDownSize.X - xOffset;
                            presentHeight = mouseDownSize.Y;
                            break;

                        case ResizeDirection.Top:
                            presentX = mouseDownLocation.X;
                            presentY = mouseDownLocation.Y + yOffset;
                            presentWidth = mouseDownSize.X;
                            presentHeight = mouseDownSize.Y - yOffset;
                            break;

                        case ResizeDirection.Right:
                            presentX = mouseDownLocation.X;
                            presentY = mouseDownLocation.Y;
                            presentWidth = mouseDownSize.X + xOffset;
                            presentHeight = mouseDownSize.Y;
                            break;

                        case ResizeDirection.Bottom:
                            presentX = mouseDownLocation.X;
                            presentY = mouseDownLocation.Y;
                            presentWidth = mouseDownSize.X;
                            presentHeight = mouseDownSize.Y + yOffset;
                            break;
                    }
                    // Dragging an edge past the opposite one stops at zero size instead of
                    // flipping the rectangle.
                    presentWidth = Math.Max(0, presentWidth);
                    presentHeight = Math.Max(0, presentHeight);
                }
                // rectRec may reach past a window edge only by the dash margin, so the dashed
                // border stays inside. Example: window 1920 wide, dash margins 2, width 404,
                // presentX 1600 gives min(1920 - 404 + 2, 1600) = 1518, putting the dash's right
                // edge at 1920.
                rectRec.Margin = new Thickness(Math.Min(ActualWidth - presentWidth + rectRecDash.Margin.Right, Math.Max(presentX, -rectRecDash.Margin.Left)),
                    Math.Min(ActualHeight - presentHeight + rectRecDash.Margin.Bottom, Math.Max(presentY, -rectRecDash.Margin.Top)), 0, 0);
                // Size is capped at the window size plus both dash margins.
                rectRec.Width = Math.Min(presentWidth, ActualWidth + rectRecDash.Margin.Left + rectRecDash.Margin.Right);
                rectRec.Height = Math.Min(presentHeight, ActualHeight + rectRecDash.Margin.Top + rectRecDash.Margin.Bottom);
                RefreshCornersLocation();
            }
        }

        private void GetMousePositionTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Elapsed fires on a pool thread, so the work runs synchronously on the UI dispatcher;
            // nothing runs when there is no current application.
            Application.Current?.Dispatcher?.Invoke(() =>
            {
                try
                {
                    var CP = new DrawingPoint();
                    // Cursor position in device-independent units, made relative to the window's
                    // truncated Left and Top to match rectRec's margin coordinates.
                    User32.GetCursorPos(ref CP);
                    CP = CoordinateHelper.ToDeviceIndependent(CP);
                    CP = new DrawingPoint(CP.X - (int)this.Left, CP.Y - (int)this.Top);
                    // mouseMiddle is shown only while the cursor is strictly inside rectRec and
                    // not in full screen.
                    if (CP.X > rectRec.Margin.Left && CP.X < rectRec.ActualWidth + rectRec.Margin.Left 
                                                   && CP.Y > rectRec.Margin.Top && CP.Y < rectRec.ActualHeight + rectRec.Margin.Top 
                                                   && !vm.IsFullScreen)
                    {
                        mouseMiddle.Visibility = Visibility.Visible;
                    }
                    else
                    {
                        mouseMiddle.Visibility = Visibility.Collapsed;
                    }

                    // mouseMiddle's top-left, converted the same way, for its hit rectangle.
                    var pMiddle = CoordinateHelper.ToDeviceIndependentPoint(mouseMiddle.PointToScreen(new WindowsPoint(0, 0)));
                    pMiddle = new WindowsPoint(pMiddle.X - (int)Left, pMiddle.Y - (int)Top);
                    if (!isMouseDown)
                    {

                        // The hit band lies inside rectRec but outside rectRec shrunk by
                        // rectRecDashDrag's stroke thickness on every side. Example: rectRec at
                        // (100,100), 400 x 300, with stroke 6 gives an inner rectangle of
                        // (106,106,388,288); cursor (103,200) is on the band, (200,200) is not.
                        Rectangle innerRect = new Rectangle((int)rectRec.Margin.Left, (int)rectRec.Margin.Top, (int)rectRec.ActualWidth, (int)rectRec.ActualHeight);
                        Rectangle rect = new Rectangle((int) (rectRec.Margin.Left + rectRecDashDrag.StrokeThickness),
                            (int) (rectRec.Margin.Top + rectRecDashDrag.StrokeThickness),
                            (int) (rectRec.ActualWidth - 2 * rectRecDashDrag.StrokeThickness),
                            (int) (rectRec.ActualHeight - 2 * rectRecDashDrag.StrokeThickness));
                        Rectangle rectM = new Rectangle((int)pMiddle.X, (int)pMiddle.Y, (int)mouseMiddle.ActualWidth, (int)mouseMiddle.ActualHeight);

                        // Clicks are taken on the band, except over the bottom-right strip in full
                        // screen, and on mouseMiddle when not in full screen; everywhere else
                        // input passes through.
                        if ((innerRect.Contains(CP) && !rect.Contains(CP) && (!vm.IsFullScreen || !rightBottomInScreenBounds.Contains(CP))) || 
                            (rectM.Contains(CP) && !vm.IsFullScreen))
                        {
                            SetNotTransparent();
                        }
                        else
                        {
                            SetTransparent();
                        }
                    }
                    else
                    {
                        // During a drag the window keeps receiving input so the drag can continue.
                        SetNotTransparent();
                    }
                }
                catch (Exception)
                {

                }
            });
        }
    }
}
