/*
 * Shows a maximized canvas on which the user places one watermark, either text or a picture, taken
 * from the view model. On load, the canvas is sized from vm.RECT divided by the DPI scale. The
 * watermark control is then built, with picture bytes read on a worker thread when the view model
 * holds no image, and registered through InitiaWatermark. When that control loads, a saved area
 * string restores its position. Escape, or MainWindow's EscFullScreen event, writes the last
 * watermark's bounds back into the area string and passes it to vm.UpdateArea, or calls vm.ClearWM
 * when none remains, then closes.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for WaterMarkFullScreenDialog.xaml
    /// </summary>
    public partial class WaterMarkFullScreenDialog : Window
    {
        #region private field

        ILog log = LogManager.GetLogger(typeof(WaterMarkDefaultDialog)); //log写入

        private ViewModels.WaterMarkFullScreenDialogViewModel vm;

        /// <summary>
        /// Copied from the view model on load and kept in unscaled pixels; dividing by the DPI
        /// scale factors gives the canvas size.
        /// </summary>
        private System.Drawing.Rectangle RECT;

        /// <summary>
        /// Canvas size in device-independent units, used as each watermark's move limits and
        /// stretch container size.
        /// </summary>
        private double FullScreenWidth { get; set; }
        private double FullScreenHeight { get; set; }

        /// <summary>
        /// Assigned only when a picture is decoded from file in LoadPic.
        /// </summary>
        private BitmapImage picWaterMark;

        /// <summary>
        /// Saved placements: the picture string is "left,top,width,height" in unscaled pixels,
        /// while the text string is "x,y" as fractions of the free space. An empty string means
        /// nothing is restored.
        /// </summary>
        public string TextWaterMarkHistoryArea = "";
        public string PicWaterMarkHistoryArea = "";

        /// <summary>
        /// Holds the control that most recently raised Selected.
        /// </summary>
        private WatermarkControl selectedWatermarkCtrl;

        /// <summary>
        /// Fires once, 5000 ms after load, to hide the hint text, and is stopped on its first tick.
        /// </summary>
        private System.Windows.Forms.Timer collapsedTimer;

        #endregion

        #region constructor

        public WaterMarkFullScreenDialog()
        {
            InitializeComponent();
            // Sizing and watermark creation wait for Loaded, so DataContext may be assigned after
            // construction.
            Loaded += OnLoaded;

            //monitor esc full screen event
            MainWindow.Instance.EscFullScreen += EscFullScreen;
            // Unsubscribing on close stops the MainWindow instance from keeping this window alive
            // or calling EscFullScreen on it after it has closed.
            Closed += (s, e) => MainWindow.Instance.EscFullScreen -= EscFullScreen;
        }


        void OnLoaded(object sender, RoutedEventArgs e)
        {
            vm = DataContext as ViewModels.WaterMarkFullScreenDialogViewModel;

            // Without a matching view model, nothing is sized or created, but the hint timer still
            // starts.
            if (vm != null)
            {
                RECT = vm.RECT;

                WindowState = WindowState.Maximized;
                // Example: a RECT width of 2880 with DpiScaleFactorX 1.5 gives a canvas width of
                // 1920.
                FullScreenWidth = RECT.Width / Helpers.DpiHelper.DpiScaleFactorX;
                watermarkCanvas.Width = FullScreenWidth;
                FullScreenHeight = RECT.Height / Helpers.DpiHelper.DpiScaleFactorY;
                watermarkCanvas.Height = FullScreenHeight;

                // Local copies let SaveArea overwrite them before they are handed to
                // vm.UpdateArea.
                TextWaterMarkHistoryArea = vm.TextWaterMarkHistoryArea;
                PicWaterMarkHistoryArea = vm.PicWaterMarkHistoryArea;

                if (vm.WaterMarkRadio == ViewModels.RadioEnum.PicWaterMark)
                {
                    LoadPic();
                }
                else
                {
                    //fuction changes the watermark
                    WaterMarkChange();
                }
            }

            collapsedTimer = new System.Windows.Forms.Timer() { Interval = 5000 };
            collapsedTimer.Tick += OnCollapsed;
            collapsedTimer.Start();
        }


        /// <summary>
        /// Children that are not WatermarkControl are skipped; each watermark gets fresh limits and
        /// is stretched to the current full-screen size.
        /// </summary>
        void watermarkCanvas_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            foreach (var child in watermarkCanvas.Children)
            {
                var watermarkCtrl = child as WatermarkControl;

                if (watermarkCtrl != null)
                {
                    SetWatermarkMax(watermarkCtrl);

                    watermarkCtrl.Stretch(FullScreenWidth, FullScreenHeight);
                }
            }
        }

        void SetWatermarkMax(WatermarkControl wmc)
        {
            wmc.MaxMoveRight = FullScreenWidth;
            wmc.MaxMoveBottom = FullScreenHeight;
        }


        void OnCollapsed(object sender, EventArgs e)
        {
            textHint.Visibility = System.Windows.Visibility.Collapsed;
            collapsedTimer.Stop();
        }

        protected override void OnPreviewKeyDown(System.Windows.Input.KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);

            Console.WriteLine("OnPreviewKeyDown Full" + DateTime.Now.ToString());

            // Same save-and-close path as EscFullScreen.
            if (e.Key == Key.Escape)
            {
                WatermarkControl childWmc = null;
                // Only the last child is kept, so if that child is not a WatermarkControl the view
                // model is cleared even when other watermarks exist.
                foreach (var child in this.watermarkCanvas.Children)
                {
                    childWmc = child as WatermarkControl;
                }

                if (childWmc != null)
                {
                    SaveArea(childWmc);

                    if (this.vm.WaterMarkRadio == ViewModels.RadioEnum.PicWaterMark)
                    {
                        vm.UpdateArea(this.PicWaterMarkHistoryArea);
                    }
                    else
                    {
                        vm.UpdateArea(this.TextWaterMarkHistoryArea);
                    }
                }
                else
                {
                    vm.ClearWM();
                }

                this.Close();
            }

            // Emptying the canvas means a later Escape finds no control and calls vm.ClearWM.
            if (e.Key == Key.Delete)
            {
                this.watermarkCanvas.Children.Clear();
            }
        }

        void EscFullScreen()
        {
            WatermarkControl childWmc = null;
            foreach (var child in this.watermarkCanvas.Children)
            {
                childWmc = child as WatermarkControl;
            }

            if (childWmc != null)
            {
                SaveArea(childWmc);

                if (this.vm.WaterMarkRadio == ViewModels.RadioEnum.PicWaterMark)
                {
                    vm.UpdateArea(this.PicWaterMarkHistoryArea);
                }
                else
                {
                    vm.UpdateArea(this.TextWaterMarkHistoryArea);
                }
            }
            else
            {
                vm.ClearWM();
            }

            this.Close();
        }


        /// <summary>
        /// Runs after layout so ActualWidth and ActualHeight are known, which the text case needs.
        /// A saved string with too few comma-separated parts, or a non-numeric part, throws here.
        /// </summary>
        void OnWatermarkControlLoaded(object sender, RoutedEventArgs e)
        {
            var wmc = sender as WatermarkControl;

            if (wmc == null)
            {
                return;
            }

            if ((!string.IsNullOrEmpty(PicWaterMarkHistoryArea) && vm.WaterMarkRadio.Equals(ViewModels.RadioEnum.PicWaterMark))
                || (!string.IsNullOrEmpty(TextWaterMarkHistoryArea) && vm.WaterMarkRadio.Equals(ViewModels.RadioEnum.TextWaterMark)))
            {
                var arrArea = new string[4];


                if (vm.WaterMarkRadio.Equals(ViewModels.RadioEnum.PicWaterMark))
                {
                    // Example at scale 1.5: "300,150,600,450" becomes x 200, y 100, width 400,
                    // height 300.
                    arrArea = PicWaterMarkHistoryArea.Split(',');
                    WatermarkControlUpdate(wmc,
                        double.Parse(arrArea[0], CultureInfo.InvariantCulture) / Helpers.DpiHelper.DpiScaleFactorX,
                        double.Parse(arrArea[1], CultureInfo.InvariantCulture) / Helpers.DpiHelper.DpiScaleFactorY,
                        double.Parse(arrArea[2], CultureInfo.InvariantCulture) / Helpers.DpiHelper.DpiScaleFactorX,
                        double.Parse(arrArea[3], CultureInfo.InvariantCulture) / Helpers.DpiHelper.DpiScaleFactorY);
                }
                else
                {
                    // Fractions are multiplied by the free space, so "0.5,1" with a 1920-wide
                    // canvas and a 400-wide control gives x 760, and y puts the control flush with
                    // the bottom.
                    arrArea = TextWaterMarkHistoryArea.Split(',');
                    WatermarkControlUpdate(wmc,
                        double.Parse(arrArea[0], CultureInfo.InvariantCulture) * (FullScreenWidth - wmc.ActualWidth),
                        double.Parse(arrArea[1], CultureInfo.InvariantCulture) * (FullScreenHeight - wmc.ActualHeight),
                        wmc.ActualWidth,
                        wmc.ActualHeight);
                }

            }
        }

        /// <summary>
        /// Keeps one selection at a time by clearing IsSelected on every other child.
        /// </summary>
        void OnWatermarkControlSelected(object sender, EventArgs e)
        {
            if (sender is WatermarkControl)
            {
                selectedWatermarkCtrl = sender as WatermarkControl;

                foreach (var child in watermarkCanvas.Children)
                {
                    var controlElement = child as WatermarkControl;

                    if (controlElement != sender)
                    {
                        controlElement.IsSelected = false;
                    }
                }
            }
        }


        /// <summary>
        /// StretchSelfBounds is kept equal to the canvas position, because SaveArea later reads the
        /// position from it.
        /// </summary>
        void WatermarkControlUpdate(WatermarkControl wmc, double x, double y, double w, double h)
        {
            wmc.Width = w;
            wmc.Height = h;
            Canvas.SetLeft(wmc, x);
            Canvas.SetTop(wmc, y);
            wmc.StretchSelfBounds = new Rect(x, y, w, h);
            wmc.StretchContainerSize = new Size(FullScreenWidth, FullScreenHeight);
        }

        #endregion


        /// <summary>
        /// Builds a text watermark from the view model's text, font and colour; its Loaded event
        /// fires after layout and restores any saved position.
        /// </summary>
        void WaterMarkChange()
        {
            var wmc = new WatermarkControl(vm.WaterMarkText, vm.WaterMarkFonts.ChosenFont, vm.WaterMarkFonts.TextColor);
            this.watermarkCanvas.Children.Add(wmc);

            InitiaWatermark(wmc);
        }

        /// <summary>
        /// When the view model has no image, the file is read on a thread-pool task, and the
        /// decoding and canvas changes are marshalled back to the UI thread. If opening the file
        /// fails, the error is logged and the canvas stays empty.
        /// </summary>
        void LoadPic()
        {
            Task.Factory.StartNew(() =>
            {
                if (vm.picWaterMark == null)
                {
                    int orientation = 0;
                    var ms = new MemoryStream();

                    try
                    {
                        using (Stream s = File.Open(vm.ChoosePicPath, FileMode.Open, FileAccess.Read))
                        {
                            // The bytes are copied to memory first, then the file stream is
                            // rewound so the orientation is read from its start.
                            s.CopyTo(ms);
                            s.Position = 0;
                            orientation = Helpers.ImageHelper.GetOrientation(s);
                            s.Dispose();
                        }

                        // Rewound so the transform or decoder reads from the first byte.
                        ms.Position = 0;
                    }
                    catch (Exception ex)
                    {
                        log.ErrorFormat("Error while opening image file: {0}, {1}.", vm.ChoosePicPath, ex.Message);
                        return;
                    }

                    // A positive orientation value rotates or flips the bytes before they are
                    // decoded.
                    if (orientation > 0)
                    {
                        ms = Helpers.ImageHelper.TransformImage(ms, orientation) as MemoryStream;
                    }

                    // Invoke blocks the worker until the UI-thread work finishes.
                    this.Dispatcher.Invoke(new Action(() =>
                    {

                        try
                        {
                            var bi = new BitmapImage();
                            bi.BeginInit();
                            bi.StreamSource = ms;
                            bi.EndInit();

                            this.picWaterMark = bi;

                            if (bi.PixelHeight > 4000)
                                bi.DecodePixelHeight = 4000;

                            // Cleared so only the new picture watermark remains on the canvas.
                            this.watermarkCanvas.Children.Clear();
                            var wmc = new WatermarkControl(bi);
                            this.watermarkCanvas.Children.Add(wmc);

                            InitiaWatermark(wmc);

                            bi = null;
                        }
                        catch (Exception ex)
                        {
                            log.ErrorFormat("Error while creating image watermark, {0}.", ex.Message);
                        }
                    }));

                    ms = null;
                }
                else
                {
                    // Reuses the view model's existing image without touching the file.
                    this.Dispatcher.Invoke(new Action(() =>
                    {
                        this.watermarkCanvas.Children.Clear();
                        var wmc = new WatermarkControl(vm.picWaterMark);
                        this.watermarkCanvas.Children.Add(wmc);

                        InitiaWatermark(wmc);
                    }));
                }
            });
        }

        /// <summary>
        /// Initialize the watermark control: sets its startup position,
        /// hooks its loaded and selected events, selects it and sets its movement bounds
        /// </summary>
        void InitiaWatermark(WatermarkControl wmc, Point? location = null)
        {
            // Every call here omits location, so StartupPos is always null.
            wmc.StartupPos = location;
            wmc.Loaded += OnWatermarkControlLoaded;
            wmc.Selected += OnWatermarkControlSelected;
            wmc.IsSelected = true;

            SetWatermarkMax(wmc);
        }


        #region save position

        /// <summary>
        /// A picture keeps absolute bounds in unscaled pixels. A text watermark keeps its position
        /// as a fraction of the free space, so it can be replayed after its size changes. A
        /// zero-size control returns early and leaves the old string unchanged.
        /// </summary>
        private void SaveArea(WatermarkControl wmc)
        {
            var rect = wmc.StretchSelfBounds;

            if (vm.WaterMarkRadio.Equals(ViewModels.RadioEnum.PicWaterMark))
            {
                //pic
                if (wmc.ActualWidth == 0 && wmc.ActualHeight == 0)
                {
                    return;
                }

                // Left and top come from StretchSelfBounds, but width and height come from the
                // rendered size.
                PicWaterMarkHistoryArea = string.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}",
                    rect.Left * Helpers.DpiHelper.DpiScaleFactorX,
                    rect.Top * Helpers.DpiHelper.DpiScaleFactorY,
                    wmc.ActualWidth * Helpers.DpiHelper.DpiScaleFactorX,
                    wmc.ActualHeight * Helpers.DpiHelper.DpiScaleFactorY);
            }
            else if (vm.WaterMarkRadio.Equals(ViewModels.RadioEnum.TextWaterMark))
            {
                //text
                if (wmc.ActualWidth == 0 && wmc.ActualHeight == 0)
                {
                    return;
                }

                // Example: RECT width 2880, control 400 units at scale 1.5 (600 pixels) gives
                // widthDiff 2280. A left of 760 becomes 1140 pixels, and 1140 / 2280 = 0.5.
                var widthDiff = RECT.Width - wmc.ActualWidth * Helpers.DpiHelper.DpiScaleFactorX;
                var heightDiff = this.RECT.Height - wmc.ActualHeight * Helpers.DpiHelper.DpiScaleFactorY;
                // A control as wide or tall as the screen makes the difference zero, so the double
                // division yields Infinity or NaN rather than throwing.
                var width = rect.Left * Helpers.DpiHelper.DpiScaleFactorX / widthDiff;
                var height = rect.Top * Helpers.DpiHelper.DpiScaleFactorY / heightDiff;
                TextWaterMarkHistoryArea = string.Format(CultureInfo.InvariantCulture, "{0},{1}", width, height);
            }
        }
        #endregion
    }
}
