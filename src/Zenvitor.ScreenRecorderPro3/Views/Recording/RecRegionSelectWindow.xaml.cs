/*
 * Shows a full-screen overlay over a frozen screenshot and lets the user pick a recording region,
 * either by dragging a rectangle or by hovering to snap to the window under the cursor.
 * BindViewModel sizes the overlay to the desktop bounds and runs on construction and on every
 * DataContext change. Mouse down records the anchor, mouse moves redraw the crosshair and
 * selection through UpdateLocation, and mouse up passes the selection to the view model. The
 * shared fields selectionRect, mouseDownPosion, isMouseDown, cancel and desktopRect carry state
 * between these handlers.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.Utils.Record;
using Zenvitor.Utils.ScreenshotLight;
using GalaSoft.MvvmLight.Messaging;
using log4net;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using System.Windows.Threading;
using Point = System.Windows.Point;
using Rectangle = System.Drawing.Rectangle;

namespace Zenvitor.ScreenRecorderPro3.Views.Recording
{
    /// <summary>
    /// RecRegionSelectWindow.xaml 的交互逻辑
    /// </summary>
    public partial class RecRegionSelectWindow : Window
    {
        private ILog log = log4net.LogManager.GetLogger(typeof(CameraPreviewDialogViewModel));

        /// <summary>
        /// Chooses in UpdateLocation between drawing a dragged rectangle and snapping to the window
        /// under the cursor.
        /// </summary>
        private bool isMouseDown = false;
        /// <summary>
        /// Set by a right press and read on mouse up, where it picks Cancel over OK.
        /// </summary>
        bool cancel = false;
        /// <summary>
        /// Anchor of the drag and the reference for the jitter test in OnMouseMove; before any
        /// press it is the overlay origin.
        /// </summary>
        Point mouseDownPosion = new Point(0, 0);
        /// <summary>
        /// Selection in overlay coordinates, relative to desktopRect's top-left corner.
        /// </summary>
        Rect selectionRect = new Rect(0, 0, 0, 0);
        Rect desktopRect = new Rect(0, 0, 0, 0);
        RecRegionSelectViewModel vm = null;
        WindowDetails desktop;

        public RecRegionSelectWindow()
        {
            this.InitializeComponent();

            this.MouseDown += MainWindow_MouseDown;
            this.MouseUp += MainWindow_MouseUp;
            // The system cursor is hidden because UpdateLocation draws crosshair lines and
            // crossImg at the pointer instead.
            this.Cursor = Cursors.None;
            this.Loaded += RecRegionSelectWindow_Loaded;

            // The dialog service sets DataContext after construction, so the view model and the
            // desktop bounds are taken up when it arrives.
            this.DataContextChanged += (s, e) => BindViewModel();
            // DataContext is normally still null here, so vm is null and the overlay is sized to
            // the desktop window from WindowDetails.GetDesktopWindow.
            BindViewModel();
        }

        private void BindViewModel()
        {
            vm = this.DataContext as RecRegionSelectViewModel;
            vm?.SetBoundedWindowCommand.Execute(this);
            desktop = vm?.Desktop == null ? WindowDetails.GetDesktopWindow() : vm?.Desktop;

            // The overlay's size and position come from this rectangle, and desktopRect later
            // serves as the origin for converting between overlay and screen coordinates.
            desktopRect = desktop.WindowRect.ToDeviceIndependentRect();

            this.Width = desktopRect.Width;
            this.Height = desktopRect.Height;
            this.Left = desktopRect.Left;
            this.Top = desktopRect.Top;
        }

        private void RecRegionSelectWindow_Loaded(object sender, RoutedEventArgs e)
        {
            Bitmap bp = ScreenCaptor.CaptureAllFullScreen();
            // At 96 DPI one bitmap pixel maps to one unit; the copied size is Height times Stride,
            // e.g. 1080 rows of stride 7680 give 8,294,400 bytes.
            WriteableBitmap wbm = new WriteableBitmap(bp.Width, bp.Height, 96, 96, System.Windows.Media.PixelFormats.Pbgra32, null);
            BitmapData bd = bp.LockBits(new Rectangle(new System.Drawing.Point(0, 0), bp.Size), ImageLockMode.ReadOnly, bp.PixelFormat);
            wbm.WritePixels(new Int32Rect(0, 0, bp.Width, bp.Height), bd.Scan0, bd.Height * bd.Stride, bd.Stride, 0, 0);
            bp.UnlockBits(bd);
            // WritePixels has already copied the pixels, so the GDI bitmap can be released; Freeze
            // makes the shared image read-only for both consumers.
            bp.Dispose();
            wbm.Freeze();

            this.backImg.ImageSource = wbm;
            this.clipImg.Source = wbm;
        }

        protected override void OnMouseMove(System.Windows.Input.MouseEventArgs e)
        {
            base.OnMouseMove(e);
            Point mouseMovePoint = e.GetPosition(this);
            // Moves of 8 or less on both axes from the anchor are ignored, e.g. from (100,100) a
            // move to (105,106) is dropped while (109,100) updates.
            if (Math.Abs(mouseMovePoint.X - mouseDownPosion.X) > 8 || Math.Abs(mouseMovePoint.Y - mouseDownPosion.Y) > 8)//用来测试鼠标是否晃动
            {
                this.UpdateLocation(mouseMovePoint);
            }
        }

        private void MainWindow_MouseUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            this.ReleaseMouseCapture();

            // Without a view model there is nowhere to send the result, so the overlay simply
            // closes.
            if (vm == null)
            {
                this.Close();
                return;
            }

            if (cancel)
            {
                vm.CancelCommand?.Execute(null);
                vm.CloseCommand?.Execute(null);
                return;
            }

            // The chosen area goes to the view model, relative to the overlay origin as
            // ConvertRegionRect expects.
            vm.RegionRect = new Rectangle((int)selectionRect.X, (int)selectionRect.Y, (int)selectionRect.Width, (int)selectionRect.Height);
            // The int casts above truncate, so X 10.7 and width 100.9 become 10 and 100; OKCommand
            // runs before CloseCommand.
            vm.OKCommand?.Execute(null);
            vm.CloseCommand?.Execute(null);
        }


        private void MainWindow_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // A right press only arms cancellation; the mouse is not captured and the cancel
            // happens on release.
            if (e.RightButton == MouseButtonState.Pressed)
            {
                cancel = true;
                return;
            }

            // Clears a cancel armed by an earlier right press.
            cancel = false;
            mouseDownPosion = e.GetPosition(this);
            isMouseDown = true;
            // Capture keeps mouse moves and the release coming to this window while the button is
            // held.
            this.CaptureMouse();
        }

        private void UpdateLocation(Point location)
        {
            horizontalLine.X1 = 0;
            horizontalLine.X2 = this.Width;
            verticalLine.Y1 = 0;
            verticalLine.Y2 = this.Height;
            horizontalLine.Y1 = horizontalLine.Y2 = location.Y;
            verticalLine.X1 = verticalLine.X2 = location.X;
            crossImg.Margin = new Thickness(location.X - 91.5, location.Y - 91.5, 0, 0);

            if (isMouseDown)
            {
                // The rectangle is normalised for drags in any direction, e.g. anchor (300,200)
                // and pointer (100,250) give origin (100,200), width 200, height 50.
                selectionRect.Location = new Point(Math.Min(mouseDownPosion.X, location.X), Math.Min(mouseDownPosion.Y, location.Y));
                selectionRect.Width = Math.Abs(location.X - mouseDownPosion.X);
                selectionRect.Height = Math.Abs(location.Y - mouseDownPosion.Y);

                rect.Rect = selectionRect;
                // The four gray bands cover everything outside the selection; Max keeps each width
                // or height at zero or more, e.g. width 1920, left 100, width 200 gives a right
                // band of 1620.
                leftGrayRect.Width = Math.Max(rect.Rect.Left, 0);
                topGrayRect.Height = Math.Max(rect.Rect.Top, 0);
                rightGrayRect.Width = Math.Max(grid.ActualWidth - rect.Rect.Left - rect.Rect.Width, 0);
                bottomGrayRect.Height = Math.Max(grid.ActualHeight - rect.Rect.Top - rect.Rect.Height, 0);

                // With tip height 30, a top of 20 puts the tip inside the selection at 21, while a
                // top of 100 puts it above at 69.
                double spaceAbove = rect.Rect.Top - desktopRect.Y;
                tipArea.Margin = new Thickness(rect.Rect.Left, spaceAbove <= tipArea.ActualHeight ? rect.Rect.Top + 1 : rect.Rect.Top - tipArea.ActualHeight - 1, 0, 0);
            }
            else if (vm?.WinDetails != null)
            {
                List<WindowDetails> winDetails = vm?.WinDetails;
                WindowDetails hitWindow = null;
                try
                {
                    // The pointer is shifted by the desktop origin and converted to device units
                    // to match window rectangles.
                    double x = (location.X + desktopRect.X).ToDeviceDependent();
                    double y = (location.Y + desktopRect.Y).ToDeviceDependent();
                    // List order decides the result: the first window containing the point wins.
                    foreach (WindowDetails wd in winDetails)
                    {
                        if (wd.Contains(x, y))
                        {
                            WindowDetails wdd = wd.FindChildUnderPoint(x, y, true);
                            // The first window containing the point is taken. A match whose child
                            // is at least as large in both dimensions as an earlier candidate is
                            // skipped, but hitWindow is only set right before the break, so this
                            // branch is reached only if that changes.
                            if (hitWindow != null && (wdd.WindowRect.Width >= hitWindow.WindowRect.Width && wdd.WindowRect.Height >= hitWindow.WindowRect.Height))
                            {
                                continue;
                            }
                            else
                            {
                                hitWindow = wdd;
                                break;
                            }
                        }
                    }

                    if (hitWindow != null)
                    {
                        Console.WriteLine(hitWindow.ClassName + "::" + hitWindow.Text + "::" + hitWindow.Handle.ToString());
                        // The hit window's rectangle is converted back and made relative to the
                        // overlay origin, matching the drag path's coordinates.
                        var r = hitWindow.WindowRect.ToDeviceIndependent();
                        selectionRect.Location = new Point(r.Location.X - desktopRect.X, r.Location.Y - desktopRect.Y);
                        selectionRect.Width = r.Size.Width;
                        selectionRect.Height = r.Size.Height;

                        rect.Rect = selectionRect;
                        leftGrayRect.Width = Math.Max(rect.Rect.Left, 0);
                        topGrayRect.Height = Math.Max(rect.Rect.Top, 0);
                        rightGrayRect.Width = Math.Max(this.ActualWidth - rect.Rect.Left - rect.Rect.Width, 0);
                        bottomGrayRect.Height = Math.Max(this.ActualHeight - rect.Rect.Top - rect.Rect.Height, 0);

                        double spaceAbove = rect.Rect.Top - desktopRect.Y;
                        tipArea.Margin = new Thickness(rect.Rect.Left, spaceAbove <= tipArea.ActualHeight ? rect.Rect.Top + 1 : rect.Rect.Top - tipArea.ActualHeight - 1, 0, 0);
                    }
                }

                catch (Exception)
                {
                    throw;
                }
            }
        }
    }
}
