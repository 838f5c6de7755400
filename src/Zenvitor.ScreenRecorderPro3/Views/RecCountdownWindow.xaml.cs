/*
 * Displays a countdown overlay over a screen region before recording starts. ShowCountdown builds
 * the window for the region, sets the starting count from AppSettings.RecCountDown and blocks in
 * ShowDialog. After the first render, a one-second DispatcherTimer lowers the count while a worker
 * thread spins an image. When the count reaches zero the tick clears animating, and the spin loop
 * then closes the window through the dispatcher. The webcam recording option is switched off while
 * the overlay is open and put back when it closes.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;
using Zenvitor.ScreenRecorderPro3.Helpers;
using log4net;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for RecCountdownWindow.xaml
    /// </summary>
    public partial class RecCountdownWindow : Window
    {
        #region private members

        private static readonly ILog log = LogManager.GetLogger(typeof(RecCountdownWindow));

        private bool animating = false;

        private IntPtr _handle = IntPtr.Zero;
        /// <summary>
        /// Created on first read and cached, so later reads return the same handle.
        /// </summary>
        public IntPtr Handle
        {
            get
            {
                if (_handle == IntPtr.Zero)
                {
                    _handle = WindowExt.GetHandle(this);
                }
                return _handle;
            }
        }

        /// <summary>
        /// Region inside the window where the image and tip text are laid out, in
        /// device-independent units and inset 2 px per side. It stays all zeros unless
        /// SetRegionBounds is called.
        /// </summary>
        private Rectangle contentBounds;

        private DispatcherTimer countDownTimer;
        /// <summary>
        /// Count still to show; the tick lowers it by one each second.
        /// </summary>
        public int cdNum = AppSettings.RecCountDown;

        private bool webcomState = false;
        #endregion
        /// <summary>
        /// Shows the overlay modally over recRegion and blocks until the countdown ends and the
        /// window closes itself.
        /// </summary>
        public static void ShowCountdown(Rectangle recRegion)
        {
            // Instance is set before ShowDialog so the open overlay can be reached through the
            // static property while the call is blocked; OnClosed resets it to null.
            Instance = new RecCountdownWindow(recRegion);
            Instance.cdNum = AppSettings.RecCountDown;
            // Must come before ShowDialog, because OnLoaded sizes gridContent from contentBounds.
            Instance.SetRegionBounds(recRegion);
            Instance.UpdateCountdown();
            Instance.ShowDialog();
        }

        public static RecCountdownWindow Instance
        {
            get;
            private set;
        }

        /// <summary>
        /// Covers the combined bounds of all screens, inset by 2 px, instead of a single region.
        /// </summary>
        public RecCountdownWindow()
        {
            InitializeComponent();
            WindowExt.DisableAltF4(this);
            Loaded += OnLoaded;
            this.Closed += OnClosed;

            // One tick per second; each tick removes one from the displayed count.
            countDownTimer = new DispatcherTimer { Interval = new TimeSpan(0, 0, 0, 0, 1000) };
            countDownTimer.Tick += OnCountDownTimerTick;

            Rectangle sRect = this.adjustRect(CoordinateHelper.ToDeviceIndependent(ScreenHelper.GetAllScreenBounds()));
            WindowExt.SetBounds(this, new Rect(sRect.X, sRect.Y, sRect.Width, sRect.Height));
        }

        public RecCountdownWindow(Rectangle recRegion)
        {
            InitializeComponent();
            WindowExt.DisableAltF4(this);
            Loaded += OnLoaded;
            this.Closed += OnClosed;

            countDownTimer = new DispatcherTimer { Interval = new TimeSpan(0, 0, 0, 0, 1000) };
            countDownTimer.Tick += OnCountDownTimerTick;

            // The window covers the whole region without the 2 px inset; only contentBounds is
            // inset.
            Rectangle rect = CoordinateHelper.ToDeviceIndependent(recRegion);
            WindowExt.SetBounds(this, new Rect(rect.X, rect.Y, rect.Width, rect.Height));
        }

        private void SetRegionBounds(Rectangle rect)
        {
            Rectangle reg = CoordinateHelper.ToDeviceIndependent(rect);
            contentBounds = this.adjustRect(reg);
        }

        //调整一下content的位置
        private Rectangle adjustRect(Rectangle rect)
        {
            // Shrinks the rectangle by 2 px on every side, for example (100, 50, 800, 600) becomes
            // (102, 52, 796, 596).
            return new Rectangle(rect.X + 2, rect.Y + 2, rect.Width - 4, rect.Height - 4);
        }

        private void UpdateCountdown()
        {
            this.txtCount.Visibility = System.Windows.Visibility.Visible;
            // Never shows 0. The last tick displays "1" before the window closes.
            this.txtCount.Text = (cdNum == 0 ? 1 : cdNum).ToString();
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            WindowExt.SetTransparent(this, true);
            // The current webcam setting is saved before it is turned off, so OnClosed can restore
            // the value the user had.
            webcomState = UIRecOptions.Instance.RecordWebcamEnabled;
            if (UIRecOptions.Instance.RecordWebcamEnabled)
            {
                UIRecOptions.Instance.RecordWebcamEnabled = false;
            }
            // If layout throws, the window closes right away and OnClosed still restores the
            // webcam setting.
            try
            {
                Canvas.SetLeft(rectBack, 0);
                Canvas.SetTop(rectBack, 0);
                // rectBack fills the whole canvas, while gridContent takes the inset region's size
                // at the canvas origin.
                rectBack.Width = canvasRoot.ActualWidth;
                rectBack.Height = canvasRoot.ActualHeight;

                Canvas.SetLeft(gridContent, 0);
                Canvas.SetTop(gridContent, 0);
                gridContent.Width = contentBounds.Width;
                gridContent.Height = contentBounds.Height;
                gridContent.Visibility = Visibility.Visible;

                this.tipText.Text = CountTipsModel.GetTipText();
                this.UpdateImagesLayout();
            }
            catch (Exception ex)
            {
                this.Close();
            }
        }

        private void OnClosed(object sender, EventArgs e)
        {
            UIRecOptions.Instance.RecordWebcamEnabled = webcomState;
            Instance = null;
            log.Info("RecCountdownWindow close");
        }

        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);
            // The timer starts only after the first render, so the first second is counted from
            // when the number is visible.
            countDownTimer.Start();
            UpdateCountdown();
            StartAnimate();
        }

        /// <summary>
        /// With a start of 3, the screen shows 3, then 2 and 1 after the first two ticks. The third
        /// tick reaches 0, still shows 1, stops the timer and clears animating, which lets the spin
        /// thread close the window.
        /// </summary>
        private void OnCountDownTimerTick(object sender, EventArgs e)
        {
            cdNum -= 1;
            UpdateCountdown();

            //倒计时结束
            if (cdNum <= 0)
            {
                countDownTimer.Stop();
                animating = false;
            }
        }

        /// <summary>
        /// Spins imgBack 5 degrees every 50 ms, so one full turn takes 72 steps, about 3.6 s. The
        /// loop runs on a background thread and marshals each frame to the dispatcher. The window
        /// is closed from this thread once animating goes false, so closing is tied to the
        /// countdown tick.
        /// </summary>
        private void StartAnimate()
        {
            this.animating = true;
            Thread t = new Thread(new ParameterizedThreadStart((p) =>
            {
                int angle = 0;
                while (this.animating)
                {
                    angle += 5;
                    if (angle >= 360) angle = 0;

                    this.Dispatcher.Invoke(new Action(() =>
                    {
                        //旋转动画
                        RotateTransform rt = new RotateTransform(angle);
                        rt.CenterX = imgBack.ActualWidth / 2.0;
                        rt.CenterY = imgBack.ActualHeight / 2.0;
                        imgBack.RenderTransform = rt;
                    }));

                    // Checked again so that when animating was cleared during the Invoke, the
                    // close happens without another 50 ms delay.
                    if (this.animating) Thread.Sleep(50);
                }
                // Close is marshaled because the window belongs to the UI thread. Closing ends
                // ShowDialog in ShowCountdown and runs OnClosed.
                this.Dispatcher.Invoke(new Action(() =>
                {
                    this.Close();
                }));
            }));
            // Background, so a window that is still spinning does not keep the process alive at
            // exit.
            t.IsBackground = true;
            t.Start();
        }

        /// <summary>
        /// Sizes imgBack as a square of the DPI-scaled 230, limited to 4/5 of the content's shorter
        /// side. The tip text is placed 34 scaled units below the centred image. At a scale of 1,
        /// content of 300x250 gives a 200x200 image with textTop = 25 + 200 + 34 = 259, which is
        /// more than 250 - 50, so the tip is hidden.
        /// </summary>
        private void UpdateImagesLayout()
        {
            Rect rcInContent = new Rect(0, 0, gridContent.Width, gridContent.Height);

            System.Windows.Size szBaseImgSize = new System.Windows.Size(DpiHelper.GetScaledValue(230,ScaleXY.Y), DpiHelper.GetScaledValue(230,ScaleXY.Y));

            double imgWidth = szBaseImgSize.Width;
            double imgHeight = szBaseImgSize.Height;
            if (rcInContent.Width > rcInContent.Height)
            {
                imgHeight = Math.Min(rcInContent.Height * 4 / 5, szBaseImgSize.Height);
                imgWidth = imgHeight * szBaseImgSize.Width / szBaseImgSize.Height;
            }
            else
            {
                imgWidth = Math.Min(rcInContent.Width * 4 / 5, szBaseImgSize.Width);
                imgHeight = imgWidth * szBaseImgSize.Height / szBaseImgSize.Width;
            }

            imgBack.Width = imgWidth;
            imgBack.Height = imgHeight;

            double textTop = (gridContent.Height - imgHeight) / 2 + imgHeight + DpiHelper.GetScaledValue(34f, ScaleXY.Y);
            if (textTop > gridContent.Height - 50)
            {
                tipText.Visibility = Visibility.Hidden;
            }
            else
            {
                Thickness thick = new Thickness(0, textTop, 0, 0);
                tipText.Margin = thick;
            }

            this.UpdateLayout();
        }
    }
}
