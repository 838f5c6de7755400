/*
 * Draws a transparent overlay across every screen, showing the recording region with its border,
 * center move handle, size label and window-locked tip, and lets the user move or resize that
 * region with the mouse. Mouse down saves the cursor position, region, screen bounds and a 1–9
 * grip code. Later moves rebuild the region from that saved state, either freely in
 * UpdateRegionDirect or at the saved aspect ratio in UpdateBoundsShift. Each new SelectedRegion is
 * written to UIRecOptions and animated over ten timer ticks, and option changes come back through
 * OnUIRecOptionsPropertyChanged once SetUp has subscribed. A 20 ms timer follows a locked window's
 * rectangle, and an app-bar callback tracks other applications going full screen.
 */
using Zenvitor.ScreenRecorderPro3.Drawing;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Properties;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Wrapper;
using WindowsMouseHook;
using log4net;
using MvvmDialogs;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Text;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using Cursors = System.Windows.Forms.Cursors;
using Point = System.Drawing.Point;
using Size = System.Drawing.Size;

namespace Zenvitor.ScreenRecorderPro3.Forms
{
    /// <summary>
    /// One instance at a time: Instance creates it on first use, and OnClosed clears it so that the
    /// next access builds a fresh form.
    /// </summary>
    [Obsolete]
    public class RecRegionSelectForm : DirectDrawForm
    {
        private static RecRegionSelectForm instance;
        /// <summary>
        /// Alpha 1 makes this fill all but invisible behind the move icon.
        /// </summary>
        private static readonly Brush centerBackBrush = new SolidBrush(Color.FromArgb(1, Color.White));
        private readonly ILog log = LogManager.GetLogger(typeof (RecRegionSelectForm));
        private static readonly Brush sizeTextForeBrush = new SolidBrush(Color.White);
        private static readonly Brush sizeTextBackBrush = new SolidBrush(Color.FromArgb(208, 0, 0, 0));
        private static readonly Pen lockWinTipBorderPen = new Pen(Color.FromArgb(102, 0, 0, 0));
        private static readonly Brush lockWinTipBackBrush = new SolidBrush(Color.FromArgb(102, 0, 0, 0));
        /// <summary>
        /// Screen coordinates taken from MousePosition at mouse down; drag offsets are measured
        /// from here.
        /// </summary>
        private Point mouseDownPos = Point.Empty;
        /// <summary>
        /// Region as it was at mouse down. Each move rebuilds the region from this snapshot, so
        /// rounding does not add up across moves.
        /// </summary>
        private Rectangle mouseDownRegion = Rectangle.Empty;
        /// <summary>
        /// Bounds of all screens at mouse down; drag results are clamped to this rectangle.
        /// </summary>
        private Rectangle mouseDownScreenBounds = Rectangle.Empty;
        /// <summary>
        /// While true, DrawOnBitmapBuffer clears the buffer and draws nothing, so the form stays up
        /// but shows nothing.
        /// </summary>
        private bool fakeHide;
        private bool mouseIsDown;
        /// <summary>
        /// Grip code from GetMovingType while dragging (1–9); set back to 0 on mouse up.
        /// </summary>
        private int mouseMovingType;

        public static RecRegionSelectForm Instance
        {
            get { return instance ?? (instance = new RecRegionSelectForm()); }
        }

        private RecRegionSelectForm()
        {
            InitializeComponent();

            DisableUserClose = true;

            // The form covers the union of all screens, so PointToClient maps screen coordinates
            // to buffer pixels.
            Bounds = ScreenHelper.GetAllScreenBounds();

            Text = Localization.Localization.Get("SelectRegion");

            // One-shot timer used by Flicker: it makes the form visible again 400 ms after it was
            // hidden.
            flickerTimer = new Timer {Interval = 400};
            flickerTimer.Tick += OnFlickerTimerTick;
            // Ten ticks at 25 ms each make a region transition last about a quarter of a second.
            animateTimer = new Timer {Interval = 25};
            animateTimer.Tick += OnAnimateTimerTick;

            // Polls the locked window's rectangle. It is enabled only while RegionMode is Window.
            lockedWindowTimer = new Timer {Interval = 20};
            lockedWindowTimer.Tick += OnLockedWindowTimerTick;
        }

        private readonly RecBorderRender borderRender = new RecBorderRender();
        private Rectangle selectedRegion = Rectangle.Empty;

        public Rectangle SelectedRegion
        {
            get { return selectedRegion; }
            // Raises the change only when the rectangle really differs. Because of this, an equal
            // value echoed back from UIRecOptions ends the round trip instead of looping.
            private set
            {
                if (selectedRegion != value)
                {
                    Rectangle oldValue = selectedRegion;
                    selectedRegion = value;
                    OnSelectedRegionChanged(oldValue, selectedRegion);
                }
            }
        }

        public bool CanAnimate { get; set; } = true;
        /// <summary>
        /// Changing the tip redraws the form. The value also decides whether UpdateSelfVisible
        /// hides the form in Window mode, and whether the form is TopMost.
        /// </summary>
        public bool ShowLockWindowTip
        {
            get { return showLockWindowTip; }
            set
            {
                if (showLockWindowTip != value)
                {
                    showLockWindowTip = value;
                    UpdateWindowShow();
                }
            }
        }

        private UIRecOptions UIRecOptions
        {
            get { return UIRecOptions.Instance; }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (AppSettings.ShowRegionCursorAlways)
            {
                log.Info("ShowRegionCursorAlways is on.");
            }
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);

            BringToFront();
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            // Undoes the PropertyChanged subscription made in SetUp, then clears the singleton so
            // Instance creates a new form.
            UIRecOptions.PropertyChanged -= OnUIRecOptionsPropertyChanged;
            instance = null;
        }

        private void OnGlobalMouseMove(object sender, MouseHook.MouseEventArgs e)
        {
            // The global hook reports screen coordinates, which match selectedRegion directly.
            // MouseIn redraws only when hover state flips, which shows or hides the center icon.
            MouseIn = selectedRegion.Contains(e.X, e.Y);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            // Without a drag, moving only changes the cursor to match the zone under it.
            if (!mouseIsDown)
            {
                UpdateCursor(e.Location);
            }
            else
            {
                // Any drag turns off reuse of the history region.
                UIRecOptions.Instance.IsUseHistoryRegion = false;
                // Holding Shift, or having LockSizeRatio set, keeps the aspect ratio the region
                // had at mouse down.
                if ((ModifierKeys & Keys.Shift) == Keys.Shift || UIRecOptions.LockSizeRatio)
                {
                    UpdateBoundsShift(e.Location);
                }
                else
                {
                    UpdateRegionDirect(e.Location);
                }

                if (ViewModelLocator.Instance.RegionFloat.IsShow)
                {
                    SelectRegionFloatDialogHelper.Hide();
                }
            }
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            // Takes focus so that keyboard modifiers such as Shift are read against this form
            // during the drag.
            Focus();
            if (e.Button == MouseButtons.Left)
            {
                mouseIsDown = true;
                mouseDownPos = MousePosition;
                mouseDownRegion = SelectedRegion;
                // e.Location is in client coordinates; GetMovingType moves the region into the
                // same space before testing.
                mouseMovingType = GetMovingType(e.Location);
                mouseDownScreenBounds = ScreenHelper.GetAllScreenBounds();
                // The main window's visibility is stored so that mouse up can restore it; the
                // window is hidden so it is not in the way during the drag.
                mainWindowVisibleBefore = MainWindow.Instance.IsVisible;
                MainWindow.Instance.Visibility = Visibility.Hidden;
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (e.Button == MouseButtons.Left)
            {
                mouseIsDown = false;
                mouseMovingType = 0;
                // The main window comes back if it was visible before the drag, or whenever no
                // recording is running.
                if (mainWindowVisibleBefore || !RecordManager.IsRecording)
                {
                    MainWindow.Instance.Visibility = Visibility.Visible;
                }
                UpdateWindowShow();
            }
        }

        protected override void DrawOnBitmapBuffer(Bitmap bitmap)
        {
            using (Graphics graphics = Graphics.FromImage(bitmap))
            {
                // The whole overlay is redrawn on a transparent bitmap each time, so nothing from
                // earlier frames stays behind.
                graphics.Clear(Color.Transparent);
                if (fakeHide)
                {
                    return;
                }
                Rectangle screenBounds = ScreenHelper.GetAllScreenBounds();
                Rectangle animatingRect = this.animatingRect;
                // Screen rectangles are moved into client space, because the bitmap origin is the
                // form's top-left corner.
                screenBounds.Location = PointToClient(screenBounds.Location);
                animatingRect.Location = PointToClient(animatingRect.Location);
                
                // Full screen counts when the mode says so or when the region matches the combined
                // screen size. In that case no move handle is drawn, and the border is drawn in
                // full-screen style.
                bool isFullScreen = UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Fullscreen ||
                                    UIRecOptions.SelectedRegion.Size == ScreenHelper.GetAllScreenBounds().Size;
                if (!isFullScreen)
                {
                    if (AppSettings.ShowRegionCursorAlways || MouseIn)
                    {
                        // The move icon shows on hover when no drag is under way, or during a move
                        // drag (code 5), but not while resizing.
                        if (!mouseIsDown || mouseMovingType == 5)
                        {
                            // A 39×39 DPI-scaled icon centered on the animated rectangle. For
                            // example, left 100 and width 400 give icon left 100 + (400 − 39) / 2
                            // = 280.
                            Size centerSize = DpiHelper.GetScaledSize(39, 39);
                            Rectangle centerRect = new Rectangle(
                                animatingRect.Left + (animatingRect.Width - centerSize.Width) / 2,
                                animatingRect.Top + (animatingRect.Height - centerSize.Height) / 2,
                                centerSize.Width,
                                centerSize.Height);
                            graphics.FillRectangle(centerBackBrush, centerRect);
                            graphics.DrawImage(ResMgr.Table.RegionMoveBack, centerRect);
                        }
                    }
                }

                borderRender.DrawBorder(graphics, animatingRect, isFullScreen, screenBounds);

                if (ShowLockWindowTip)
                {
                    string tip = Localization.Localization.Get("WindowLocked");
                    Size textSize = graphics.MeasureString(tip, DrawingFonts.Font15, 2000, StrFormat.BothCentered).ToSize();
                    textSize.Width += DpiHelper.GetScaledValue(20, ScaleXY.X); //左右加边距各10px。
                    
                    int margin = DpiHelper.GetScaledValue(4, ScaleXY.X);
                    // The tip sits inside the region's top-right corner, a scaled 4 px in from
                    // each edge, and is a scaled 34 px tall.
                    Rectangle tipRect = new Rectangle(animatingRect.Right - margin - textSize.Width, animatingRect.Top + margin, textSize.Width, DpiHelper.GetScaledValue(34, ScaleXY.Y));

                    // Three-slice stretch: the 24 px edge columns of the image are drawn at a
                    // scaled 12 px width, and the middle column stretches to fill the rest. At a
                    // scale that leaves 12 unchanged, a 200 px tip gets 12 + 176 + 12.
                    var sliceBorder = new Padding(24, 0, 24, 0);   //切片边框
                    Padding scaledSliceBorder = DpiHelper.GetScaledPadding(12, 0, 12, 0);
                    Image back = Properties.Resources.lockWindowTipBack;
                    graphics.DrawImage(back, new Rectangle(tipRect.Left, tipRect.Top, scaledSliceBorder.Left, tipRect.Height),
                        new Rectangle(0, 0, sliceBorder.Left, back.Height), GraphicsUnit.Pixel);
                    graphics.DrawImage(back, new Rectangle(tipRect.Left + scaledSliceBorder.Left, tipRect.Top, tipRect.Width - scaledSliceBorder.Horizontal, tipRect.Height),
                        new Rectangle(sliceBorder.Left, 0, back.Width - sliceBorder.Horizontal, back.Height), GraphicsUnit.Pixel);
                    graphics.DrawImage(back, new Rectangle(tipRect.Right - scaledSliceBorder.Right, tipRect.Top, scaledSliceBorder.Right, tipRect.Height),
                        new Rectangle(back.Width - sliceBorder.Right, 0, sliceBorder.Right, back.Height), GraphicsUnit.Pixel);

                    graphics.TextRenderingHint = TextRenderingHint.AntiAlias;
                    graphics.DrawString(tip, DrawingFonts.Font14, Brushes.White, tipRect, StrFormat.BothCentered);
                }

                if (mouseIsDown)
                {
                    // The label shows the target region's size, not the rectangle being animated.
                    string sizeText = $"{selectedRegion.Width} x {selectedRegion.Height}";
                    Size textSize = graphics.MeasureString(sizeText, DrawingFonts.Font11, 1000, StrFormat.BothCentered).ToSize();

                    textSize.Width += DpiHelper.GetScaledValue(12, ScaleXY.X); //左右加边距各6px。
                    textSize.Height += DpiHelper.GetScaledValue(4, ScaleXY.Y);
                    // Placed just above the region's top edge, offset to the right of the vertical
                    // gripper.
                    Rectangle sizeTextRect = new Rectangle(animatingRect.Left + borderRender.VGripperSize.Width + 1, animatingRect.Top - 1 - textSize.Height, textSize.Width, textSize.Height);
                    // If the label would start above the top of all screens, it is moved down
                    // inside the region near its top edge.
                    if (sizeTextRect.Top < ScreenHelper.GetAllScreenBounds().Top)
                    {
                        sizeTextRect.Y = selectedRegion.Top + borderRender.HGripperSize.Height / 2;
                    }
                    graphics.FillRectangle(sizeTextBackBrush, sizeTextRect);
                    graphics.TextRenderingHint = TextRenderingHint.SystemDefault;
                    graphics.DrawString(sizeText, DrawingFonts.Font11, sizeTextForeBrush, sizeTextRect, StrFormat.BothCentered);
                }
            }
        }

        //UIRecOptions的属性变化响应
        private void OnUIRecOptionsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Mirrors option changes into this form's state and visibility.
            switch (e.PropertyName)
            {
                case nameof(UIRecOptions.RecordRegionEnabled):
                    UpdateSelfVisible();
                    break;

                case nameof(UIRecOptions.SelectedRegion):
                    // Goes through the SelectedRegion setter, which ignores equal values, so
                    // changes the form itself pushed out end here.
                    SelectedRegion = UIRecOptions.SelectedRegion;
                    break;

                case nameof(UIRecOptions.RegionMode):
                    // The lock timer runs only in Window mode. Leaving that mode clears the tip,
                    // and TopMost follows the tip.
                    lockedWindowTimer.Enabled = UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.Window;
                    if (UIRecOptions.Instance.RegionMode != RecordModel.SupportedRegionMode.Window)
                    {
                        ShowLockWindowTip = false;
                    }
                    TopMost = ShowLockWindowTip;
                    UpdateSelfVisible();
                    break;

                case nameof(UIRecOptions.GameModeOn):
                    UpdateSelfVisible();
                    break;
            }
        }

        private void OnSelectedRegionChanged(Rectangle oldValue, Rectangle newValue)
        {
            // updatingWindow is set while the lock timer writes UIRecOptions. The value already
            // came from there, so writing it back is skipped.
            if (!updatingWindow)
            {
                UIRecOptions.Instance.SelectedRegion = SelectedRegion;
            }
            // Each change animates from the previous rectangle, unless Animate decides to jump.
            Animate(oldValue);
        }

        private void OnOnUIRecOptionsBeginSelectRegion()
        {
            // While another selection runs, the overlay keeps its window but draws nothing.
            fakeHide = true;
            UpdateWindowShow();
        }

        private void OnUIRecOptionsEndSelectRegion()
        {
            fakeHide = false;
            // Takes the region chosen by the other selection before drawing again.
            SelectedRegion = UIRecOptions.Instance.SelectedRegion;
            UpdateWindowShow();
        }

        private void Animate(Rectangle startRect)
        {
            // No animation on the first region (old value empty), during a drag so the border
            // tracks the cursor, or when CanAnimate is off. In these cases the rectangle jumps
            // straight to the target.
            if (startRect == Rectangle.Empty || mouseIsDown || !CanAnimate)
            {
                animatingRect = selectedRegion;
                UpdateWindowShow();
            }
            else
            {
                animatStartRect = startRect;
                animatingTickCount = 0;
                animateTimer.Start();
            }
        }

        private void OnFlickerTimerTick(object sender, EventArgs e)
        {
            flickerTimer.Stop();
            this.Visible = true;
        }

        private void OnAnimateTimerTick(object sender, EventArgs e)
        {
            // Tick 10 snaps to the exact target, so integer rounding in earlier ticks never stays
            // visible.
            animatingTickCount++;
            if (animatingTickCount >= 10)
            {
                animatingRect = selectedRegion;
                animateTimer.Stop();
            }
            else
            {
                // Width and height change linearly, and the left and top edges move by half the
                // change, keeping the start rectangle's center fixed. For example, start
                // (100,100,200×100) and target width 300 give, at tick 5, left 100 − 100·5/10/2 =
                // 75 and width 250. Multiplying before dividing keeps the integer steps accurate.
                var width = selectedRegion.Width - animatStartRect.Width;
                var height = selectedRegion.Height - animatStartRect.Height;
                animatingRect = new Rectangle(
                    animatStartRect.Left - width * animatingTickCount / 10 / 2,
                    animatStartRect.Top - height * animatingTickCount / 10 / 2,
                    animatStartRect.Width + width * animatingTickCount / 10,
                    animatStartRect.Height + height * animatingTickCount / 10);
            }
            UpdateWindowShow();
        }

        private void OnLockedWindowTimerTick(object sender, EventArgs e)
        {
            // The timer stops itself once the mode is no longer Window or the window can no longer
            // be recorded. The RegionMode handler restarts it when Window mode is chosen again.
            if (UIRecOptions.Instance.RegionMode != RecordModel.SupportedRegionMode.Window)
            {
                lockedWindowTimer.Stop();
            }
            else
            {
                if (!WindowHelper.IsWindowValidForRecording(UIRecOptions.Instance.SelectedWindow))
                {
                    lockedWindowTimer.Stop();
                }
                else
                {
                    var rect = WindowHelper.GetWindowRect(UIRecOptions.Instance.SelectedWindow);
                    try
                    {
                        // The flag marks that the region comes from the window. The
                        // PropertyChanged that follows updates SelectedRegion without writing it
                        // back to the options.
                        updatingWindow = true;
                        UIRecOptions.Instance.SelectedRegion = rect;
                        UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Window;
                    }
                    finally
                    {
                        // Cleared in finally so a failed update cannot leave write-back turned
                        // off.
                        updatingWindow = false;
                    }
                }
            }
        }
        public void SetUp()
        {
            // Must be called before the form reacts to any option change or to region selection
            // starting or ending.
            UIRecOptions.PropertyChanged += OnUIRecOptionsPropertyChanged;
            UIRecOptions.BeginSelectRegion += OnOnUIRecOptionsBeginSelectRegion;
            UIRecOptions.EndSelectRegion += OnUIRecOptionsEndSelectRegion;
        }

        /// <summary>
        /// Only ever hides the form; showing is done by ShowRecRegion and ShowSelf. It hides on the
        /// mode select page, in Window mode without a locked tip, when recording conditions or the
        /// region mode do not allow the overlay, or when the main window is not shown and no drag
        /// is under way.
        /// </summary>
        private void UpdateSelfVisible()
        {
            if (ViewModelLocator.Instance.Main.MainRecControl.IsModeSelectPage)
            {
                Hide();
            }
            else
            {
                if (UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.Window && !ShowLockWindowTip)
                {
                    Hide();
                }
                else
                {
                    if (!(UIRecOptions.Instance.RecordRegionEnabled &&
                        !RecordManager.IsRecording &&
                        RecordManager.RecordingType == RecordType.Screen &&
                        !UIRecOptions.GameModeOn &&
                        (UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.Custom
                         || UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.FixedSize
                        || UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.Window
                        || UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.Fullscreen)))
                    {
                        Hide();
                    }
                    else if (!mouseIsDown && !(MainWindow.Instance.IsVisible && ViewModelLocator.Instance.Main.WindowVisibility == Visibility.Visible))
                    {
                        Hide();
                    }
                }
            }
        }

        private bool animateFormShowed;
        public void ShowRecRegion()
        {
            // On first use, an animated hint is shown modally over the region. The flag that it
            // was seen is then saved on a background task, so the caller does not wait for the
            // config write.
            if (!AppSettings.ShowedSelRegionTip && !animateFormShowed)
            {
                animateFormShowed = true;
                RecRegionAnimateForm animateForm = new RecRegionAnimateForm {Bounds = SelectedRegion, TopMost = true};
                animateForm.ShowDialog();
                Task.Factory.StartNew(() =>
                {
                    AppSettings.ShowedSelRegionTip = true;
                    AppSettings.SaveConfig();
                });
            }
            ShowSelf();
        }

        private bool showedWithOwner;
        public void Flicker()
        {
            // Hides at once; flickerTimer shows the form again 400 ms later.
            Visible = false;
            flickerTimer.Start();
        }

        private bool mainWindowVisibleBefore;
        private Timer flickerTimer;
        private Timer animateTimer;
        private bool updatingWindow;
        private Timer lockedWindowTimer;
        private Rectangle animatingRect;
        private Rectangle animatStartRect;
        private int animatingTickCount;
        /// <summary>
        /// Desktop and shell window handles, taken in RegisterAppBar; WndProc skips them when
        /// judging full-screen apps.
        /// </summary>
        private IntPtr desktopHandle;
        private IntPtr shellHandle;
        /// <summary>
        /// Message ID registered for app-bar callbacks; WndProc matches incoming messages against
        /// it.
        /// </summary>
        private int uCallBackMsg;
        private bool showLockWindowTip;
        private System.ComponentModel.IContainer components;

        private void ShowSelf()
        {
            // The first show sets the main window as owner and subscribes to its visibility
            // changes once. Later shows reuse that owner.
            if (!showedWithOwner)
            {
                showedWithOwner = true;
                Show(MainWindow.Instance);
                MainWindow.Instance.IsVisibleChanged +=
                    (s, e) =>
                    {
                        UpdateSelfVisible();
                    };
            }
            else
            {
                Show();
            }
        }

        private bool mouseIn;

        public bool MouseIn
        {
            get { return mouseIn; }
            set
            {
                if (mouseIn != value)
                {
                    mouseIn = value;
                    UpdateWindowShow();
                }
            }
        }

        public void InstallMouseHook()
        {
            try
            {
                // Turning on the hook can throw. The Enabled check below decides what follows, not
                // the exception.
                MouseHook.Enabled = true;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in enable MouseHook, {0}.", ex.Message);
            }

            if (MouseHook.Enabled)
            {
                MouseHook.GlobalMouseMove += OnGlobalMouseMove;
            }
            else
            {
                log.Info("Set ShowRegionCursorAlways");
                // Without a global hook, hover cannot be tracked, so the move icon is drawn at all
                // times.
                AppSettings.ShowRegionCursorAlways = true;
            }
        }

        public void UninstallMouseHook()
        {
            // Only a hook that is on is turned off and its handler removed, so calling this twice
            // does nothing harmful.
            if (MouseHook.Enabled)
            {
                try
                {
                    MouseHook.Enabled = false;
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error in disable MouseHook, {0}.", ex.Message);
                }

                MouseHook.GlobalMouseMove -= OnGlobalMouseMove;
            }
        }
        /// <summary>
        /// Maps a client point to a keypad-style zone: 1 2 3 along the top, 4 5 6 in the middle, 7
        /// 8 9 along the bottom. Corners are tested first, so they win where edge bands overlap.
        /// Points outside the region map too; a point left of it gives 4. With region
        /// (100,100,400×300) and grip 8, (105,105) gives 1, (300,395) gives 8, and (300,250) gives
        /// 5.
        /// </summary>
        private int GetMovingType(Point pt)
        {
            // Converts the screen-space region to client space by subtracting the form's position.
            Rectangle relativeSelectedRegion = new Rectangle(selectedRegion.Left - Left, selectedRegion.Top - Top, selectedRegion.Width, selectedRegion.Height);

            int gripWidth = borderRender.VGripperSize.Width;
            int gripHeigth = borderRender.HGripperSize.Height;

            if (pt.X < relativeSelectedRegion.Left + gripWidth && pt.Y < relativeSelectedRegion.Top + gripHeigth)
            {
                return 1;
            }
            else if (pt.X > relativeSelectedRegion.Right - gripWidth && pt.Y > relativeSelectedRegion.Bottom - gripHeigth)
            {
                return 9;
            }
            else if (pt.X < relativeSelectedRegion.Left + gripWidth && pt.Y > relativeSelectedRegion.Bottom - gripHeigth)
            {
                return 7;
            }
            else if (pt.X > relativeSelectedRegion.Right - gripWidth && pt.Y < relativeSelectedRegion.Top + gripHeigth)
            {
                return 3;
            }
            else if (pt.X < relativeSelectedRegion.Left + gripWidth)
            {
                return 4;
            }
            else if (pt.X > relativeSelectedRegion.Right - gripWidth)
            {
                return 6;
            }
            else if (pt.Y < relativeSelectedRegion.Top + gripHeigth)
            {
                return 2;
            }
            else if (pt.Y > relativeSelectedRegion.Bottom - gripHeigth)
            {
                return 8;
            }
            else
            {
                return 5;
            }
        }

        private void UpdateCursor(Point pt)
        {
            // Corners get diagonal resize cursors, edges get straight ones, and the middle gets
            // the hand used for moving.
            switch (GetMovingType(pt))
            {
                case 1:
                case 9:
                    Cursor = Cursors.SizeNWSE;
                    break;
                case 2:
                case 8:
                    Cursor = Cursors.SizeNS;
                    break;
                case 3:
                case 7:
                    Cursor = Cursors.SizeNESW;
                    break;
                case 4:
                case 6:
                    Cursor = Cursors.SizeWE;
                    break;
                default:
                    Cursor = Cursors.Hand;
                    break;
            }
        }

        private void UpdateRegionDirect(Point p)
        {
            // The argument is replaced by the screen cursor position so it matches mouseDownPos
            // and the screen-space snapshot.
            p = MousePosition;
            if (p == this.mouseDownPos)
            {
                return;
            }
            Rectangle sr = this.mouseDownRegion;
            Point mdp = this.mouseDownPos;
            Rectangle mdsb = this.mouseDownScreenBounds;
            int x, y, w, h;
            int minWidth = UIRecOptions.Instance.MinRegionWidth;
            int minHeight = UIRecOptions.Instance.MinRegionHeight;
            switch (this.mouseMovingType)
            {
                case 1:
                    // A moved edge stops at the screen bounds, and the opposite edge is held so
                    // the size never falls below the minimum. For example, with Right 500,
                    // minWidth 50 and cursor X 480, 500 − 480 < 50, so x = 450 and w = 50.
                    x = p.X < mdsb.Left ? mdsb.Left : sr.Right - p.X < minWidth ? sr.Right - minWidth : p.X;
                    y = p.Y < mdsb.Top ? mdsb.Top : sr.Bottom - p.Y < minHeight ? sr.Bottom - minHeight : p.Y;
                    w = sr.Right - x;
                    h = sr.Bottom - y;
                    break;
                case 2:
                    x = sr.Left;
                    y = p.Y < mdsb.Top ? mdsb.Top : sr.Bottom - p.Y < minHeight ? sr.Bottom - minHeight : p.Y;
                    w = sr.Width;
                    h = sr.Bottom - y;
                    break;
                case 3:
                    x = sr.Left;
                    y = p.Y < mdsb.Top ? mdsb.Top : sr.Bottom - p.Y < minHeight ? sr.Bottom - minHeight : p.Y;
                    w = p.X > mdsb.Right ? mdsb.Right - x : p.X - x < minWidth ? minWidth : p.X - x;
                    h = sr.Bottom - y;
                    break;
                case 4:
                    x = p.X < mdsb.Left ? mdsb.Left : sr.Right - p.X < minWidth ? sr.Right - minWidth : p.X;
                    y = sr.Top;
                    w = sr.Right - x;
                    h = sr.Height;
                    break;
                case 5:
                    w = sr.Width;
                    h = sr.Height;
                    // Moving keeps the size and shifts by the cursor offset; CheckX and CheckY
                    // keep the whole region on screen.
                    x = CheckX(sr.Left + p.X - mdp.X, w, mdsb);
                    y = CheckY(sr.Top + p.Y - mdp.Y, h, mdsb);
                    break;
                case 6:
                    x = sr.Left;
                    y = sr.Top;
                    w = p.X > mdsb.Right ? mdsb.Right - x : p.X - x < minWidth ? minWidth : p.X - x;
                    h = sr.Height;
                    break;
                case 7:
                    x = p.X < mdsb.Left ? mdsb.Left : sr.Right - p.X < minWidth ? sr.Right - minWidth : p.X;
                    y = sr.Top;
                    w = sr.Right - x;
                    h = p.Y > mdsb.Bottom ? mdsb.Bottom - y : p.Y < y + minHeight ? minHeight : p.Y - y;
                    break;
                case 8:
                    x = sr.Left;
                    y = sr.Top;
                    w = sr.Width;
                    h = p.Y > mdsb.Bottom ? mdsb.Bottom - y : p.Y < y + minHeight ? minHeight : p.Y - y;
                    break;
                case 9:
                    x = sr.Left;
                    y = sr.Top;
                    w = p.X > mdsb.Right ? mdsb.Right - x : p.X - x < minWidth ? minWidth : p.X - x;
                    h = p.Y > mdsb.Bottom ? mdsb.Bottom - y : p.Y < y + minHeight ? minHeight : p.Y - y;
                    break;
                default:
                    x = y = w = h = 0;
                    break;
            }
            // Code 0 (no grip) gives zero size, so nothing changes. Sizes are rounded down to even
            // numbers, so 301 becomes 300.
            if (w > 0 && h > 0)
            {
                w = w / 2 * 2;
                h = h / 2 * 2;
                SelectedRegion = new Rectangle(x, y, w, h);
            }
        }

        private void UpdateBoundsShift(Point p)
        {
            p = MousePosition;
            if (p == this.mouseDownPos)
            {
                return;
            }
            Rectangle sr = this.mouseDownRegion;
            Point mdp = this.mouseDownPos;
            Rectangle mdsb = this.mouseDownScreenBounds;
            float x, y, w, h;
            // Aspect ratio taken from the region at mouse down. For example, 400×200 gives 2.
            float ratio = sr.Width * 1.0f / sr.Height;

            int minWidth = UIRecOptions.Instance.MinRegionWidth;
            int minHeight = UIRecOptions.Instance.MinRegionHeight;

            switch (this.mouseMovingType)
            {
                // Left-side grips follow the cursor in width and derive the height, keeping the
                // bottom fixed. With ratio 2 and Right 500, dragging the left edge to 200 gives w
                // 300, h 150, and y = Bottom − 150.
                case 1:
                case 4:
                    x = p.X < mdsb.Left ? mdsb.Left : sr.Right - p.X < minWidth ? sr.Right - minWidth : p.X;
                    w = sr.Right - x;
                    h = w / ratio;
                    y = sr.Bottom - h;
                    break;
                case 2:
                    // The top grip follows the cursor in height and derives the width, keeping the
                    // right edge fixed.
                    y = p.Y < mdsb.Top ? mdsb.Top : sr.Bottom - p.Y < minHeight ? sr.Bottom - minHeight : p.Y;
                    h = sr.Bottom - y;
                    w = h * ratio;
                    x = sr.Right - w;
                    break;
                case 3:
                case 6:
                    x = sr.Left;
                    w = p.X > mdsb.Right ? mdsb.Right - x : p.X - x < minWidth ? minWidth : p.X - x;
                    h = w / ratio;
                    y = sr.Bottom - h;
                    break;
                case 5:
                    w = sr.Width;
                    h = sr.Height;
                    x = CheckX(sr.Left + p.X - mdp.X, (int)w, mdsb);
                    y = CheckY(sr.Top + p.Y - mdp.Y, (int)h, mdsb);
                    break;
                case 7:
                    x = p.X < mdsb.Left ? mdsb.Left : sr.Right - p.X < minWidth ? sr.Right - minWidth : p.X;
                    y = sr.Top;
                    w = sr.Right - x;
                    h = w / ratio;
                    break;
                case 8:
                    x = sr.Left;
                    y = sr.Top;
                    h = p.Y > mdsb.Bottom ? mdsb.Bottom - y : p.Y < y + minHeight ? minHeight : p.Y - y;
                    w = h * ratio;
                    break;
                case 9:
                    x = sr.Left;
                    w = p.X > mdsb.Right ? mdsb.Right - x : p.X - x < minWidth ? minWidth : p.X - x;
                    y = sr.Top;
                    h = w / ratio;
                    break;
                default:
                    x = y = w = h = 0;
                    break;
            }
            if (w > 0 && h > 0)
            {
                // Minimum sizes are applied after the ratio is worked out, so a clamped side can
                // move the result off the exact ratio.
                w = w < minWidth ? minWidth : w;
                h = h < minHeight ? minHeight : h;
                Rectangle resultRect = new Rectangle((int) x, (int) y, (int) w / 2 * 2, (int) h / 2 * 2);
                // The result is cropped to the saved screen bounds. A rectangle that grows past
                // them loses the part outside, and one with no overlap becomes empty.
                resultRect.Intersect(mdsb);
                SelectedRegion = resultRect;
            }
        }

        /// <summary>
        /// Clamps a left edge so the whole width stays within the bounds. For example, with bounds
        /// 0–1920, width 400 and x 1600, the result is 1520.
        /// </summary>
        private int CheckX(int x, int w, Rectangle mdsb)
        {
            if (x < mdsb.Left)
                return mdsb.Left;
            else if (x > mdsb.Right - w)
                return mdsb.Right - w;
            return x;
        }

        /// <summary>
        /// Same clamp vertically: with bounds 0–1080, height 300 and y −20, the result is 0.
        /// </summary>
        private int CheckY(int y, int h, Rectangle mdsb)
        {
            if (y < mdsb.Top)
                return mdsb.Top;
            else if (y > mdsb.Bottom - h)
                return mdsb.Bottom - h;
            return y;
        }
        public void UpdateVisible()
        {
            UpdateSelfVisible();
        }

        /// <summary>
        /// The argument says whether the form is already registered: false registers a new app bar
        /// with a callback message, and true removes it. The handles stored here are compared
        /// against in WndProc.
        /// </summary>
        public void RegisterAppBar(bool registered)
        {
            var abd = new APPBARDATA();
            // SHAppBarMessage requires cbSize to hold the structure's size.
            abd.cbSize = Marshal.SizeOf(abd);
            abd.hWnd = Handle;
            desktopHandle = APIWrapper.GetDesktopWindow();
            shellHandle = APIWrapper.GetShellWindow();

            if (!registered)
            {
                this.uCallBackMsg = APIWrapper.RegisterWindowMessage("APPBARMSG_CSDN_HELPER");
                abd.uCallbackMessage = this.uCallBackMsg;
                APIWrapper.SHAppBarMessage((int)APIWrapper.AppBarMessages.New, ref abd);
            }
            else
            {
                APIWrapper.SHAppBarMessage((int)APIWrapper.AppBarMessages.Remove, ref abd);
            }
        }
        
        protected override void WndProc(ref Message m)
        {
            if (m.Msg == this.uCallBackMsg)
            {
                // Only the full-screen notification is handled; the message still goes on to
                // base.WndProc.
                switch (m.WParam.ToInt32())
                {
                    case (int)APIWrapper.AppBarNotifications.FullScreenApp:
                        {
                            IntPtr handle = APIWrapper.GetForegroundWindow();
                            // Windows of this application, whether WinForms or WPF, and the
                            // desktop and shell windows are never counted as a full-screen app.
                            if (!System.Windows.Forms.Application.OpenForms.Cast<Form>().Any(form => handle.Equals(form.Handle))
                                && !System.Windows.Application.Current.Windows.Cast<Window>().Any(window=>handle.Equals(window.GetHandle()))
                                && !handle.Equals(desktopHandle)
                                && !handle.Equals(shellHandle))
                            {
                                // An LParam of 1 means a full-screen app is opening. Any other
                                // value clears the stored handle.
                                if ((int) m.LParam == 1)
                                {
                                    Rectangle rect = APIWrapper.GetWindowRect(handle);
                                    Rectangle rc = ScreenHelper.GetHandleInsideScreenBounds(handle);
                                    // Counts as full screen only when the window's left, right,
                                    // width and height all match the screen it lies inside.
                                    if (rect.Left == rc.Left && rect.Right == rc.Right && rect.Width == rc.Width &&
                                        rect.Height == rc.Height)
                                    {
                                        UIRecOptions.FullScreenAppHandle = handle;
                                    }
                                }
                                else
                                {
                                    UIRecOptions.FullScreenAppHandle = IntPtr.Zero;
                                }
                            }
                        }
                        break;
                }
            }
            base.WndProc(ref m);
        }
        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // RecRegionSelectForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(940, 530);
            this.Cursor = System.Windows.Forms.Cursors.SizeAll;
            this.Name = "RecRegionSelectForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "RecRegionSelectForm";
            this.ResumeLayout(false);
        }

        #endregion
        
        protected override void Dispose(bool disposing)
        {
            // Frees the components container when disposing; the base form then releases its own
            // resources.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
