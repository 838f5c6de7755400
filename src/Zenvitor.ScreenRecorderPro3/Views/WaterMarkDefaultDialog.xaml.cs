/*
 * Edits and saves a single watermark, either an image or a text, on a canvas that stands in for
 * the main window's screen area. The screen bounds are captured once in the constructor. When the
 * window loads, the view-model events are wired and the saved path and placement strings are read.
 * WaterMarkChange then rebuilds the canvas, and OnWatermarkControlLoaded sizes and places the new
 * control, either from a saved "left,top,width,height" string or centred by default. SaveArea
 * copies the live placement back into those strings, and SaveWaterMarkFile pushes them to the view
 * model and AppSettings. The full-screen editor receives the placement scaled to screen pixels
 * (image) or as ratios (text), and returns changes through UpdateArea and ClearWM.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Zenvitor.ScreenRecorderPro3.Globals;
using System.Threading.Tasks;
using System.Windows.Input;
using System.IO;
using Microsoft.Win32;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// WaterMarkDefaultDialog.xaml 的交互逻辑
    /// </summary>
    public partial class WaterMarkDefaultDialog : DialogOwnerWindow
    {
        private log4net.ILog log = LogManager.GetLogger(typeof(WaterMarkDefaultDialog));
        /// <summary>
        /// Points at the most recently constructed dialog, because the constructor assigns it.
        /// </summary>
        public static WaterMarkDefaultDialog Instance { get; private set; }

        private WaterMarkDialogViewModel vm;
        /// <summary>
        /// Both history strings hold "left,top,width,height" in canvas units, formatted with the
        /// invariant culture. An empty string means no saved placement for that mode.
        /// </summary>
        public string TextWaterMarkHistoryArea = "";
        public string PicWaterMarkHistoryArea = "";
        /// <summary>
        /// Path of the image currently shown. SaveWaterMarkFile compares it with the saved copy's
        /// path so that it does not copy a file onto itself.
        /// </summary>
        public string ChoosePicPath = "";

        /// <summary>
        /// Screen bounds of the main window. These are the full-screen coordinate space that
        /// CalcCanvasArea and UpdatePicArea scale to and from.
        /// </summary>
        private System.Drawing.Rectangle RECT;

        private WatermarkControl selectedWatermarkCtrl;

        /// <summary>
        /// Decoded image kept so WaterMarkChange can rebuild the image watermark and
        /// FullScreen_Click can pass it on.
        /// </summary>
        private BitmapImage picWaterMark;
        /// <summary>
        /// The saved text area is applied verbatim only once. Later text loads keep the control's
        /// own size and only re-fit the saved position.
        /// </summary>
        private bool firstLoad = true;
        public WaterMarkDefaultDialog()
        {
            // Read before InitializeComponent, so MainWindow.Instance must already exist.
            RECT = Helpers.ScreenHelper.GetHandleInsideScreenBounds(MainWindow.Instance.GetHandle(), false);

            Instance = this;
            InitializeComponent();

            // Setup waits for Loaded, because the placement math reads the canvas's laid-out
            // ActualWidth and ActualHeight.
            Loaded += OnLoaded;
        }

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            base.OnClosing(e);
        }
        
        //加载视图完成事件
        private void OnLoaded(object sender, System.Windows.RoutedEventArgs e)
        {
            vm = DataContext as WaterMarkDialogViewModel;
            // If DataContext is not a WaterMarkDialogViewModel, no view-model handlers are
            // attached.
            if (vm != null)
            {
                vm.WaterMarkChange += WaterMarkChange;
                vm.SaveWaterMarkFile += SaveWaterMarkFile;
                vm.SaveArea += SaveArea;
                vm.SaveFile += SaveFile;
            }

            //加载水印设置
            LoadWaterMarkFile();
        }

        /// <summary>
        /// Runs whenever a WatermarkControl in the canvas finishes loading, including each rebuild
        /// by WaterMarkChange. It sets the control's size, canvas position and stretch bounds.
        /// </summary>
        private void OnWatermarkControlLoaded(object sender, System.Windows.RoutedEventArgs e)
        {
            WatermarkControl wmctrl = sender as WatermarkControl;
            if (wmctrl == null)
            {
                return;
            }

            // && binds tighter than ||, so this asks whether the history string for the current
            // mode is non-empty.
            if (!string.IsNullOrEmpty(PicWaterMarkHistoryArea) && vm.WaterMarkRadio.Equals(RadioEnum.PicWaterMark) ||
                !string.IsNullOrEmpty(TextWaterMarkHistoryArea) && vm.WaterMarkRadio.Equals(RadioEnum.TextWaterMark))
            {
                // Split replaces this array. A history string with fewer than four comma-separated
                // parts makes the indexing below throw.
                string[] historyArea = new string[4];
                if (vm.WaterMarkRadio.Equals(RadioEnum.PicWaterMark))
                {
                    // Image mode applies the saved rectangle exactly as stored on every load.
                    historyArea = PicWaterMarkHistoryArea.Split(',');
                    WatermarkControlUpdate(wmctrl, double.Parse(historyArea[0], CultureInfo.InvariantCulture), double.Parse(historyArea[1], CultureInfo.InvariantCulture), double.Parse(historyArea[2], CultureInfo.InvariantCulture), double.Parse(historyArea[3], CultureInfo.InvariantCulture));
                    return;
                }
                else
                {
                    historyArea = TextWaterMarkHistoryArea.Split(',');
                    // On later loads the control keeps its own measured size, and the saved
                    // position is adapted to it below.
                    if (vm.WaterMarkRadio.Equals(RadioEnum.TextWaterMark) && firstLoad)
                    {
                        WatermarkControlUpdate(wmctrl, double.Parse(historyArea[0], CultureInfo.InvariantCulture), double.Parse(historyArea[1], CultureInfo.InvariantCulture), double.Parse(historyArea[2], CultureInfo.InvariantCulture), double.Parse(historyArea[3], CultureInfo.InvariantCulture));
                        firstLoad = false;
                        return;
                    }
                }

                // Only reachable for a text watermark after its first load. The size comes from
                // StartupSize, or from the actual size with the width clamped to the canvas.
                double imageWidth = wmctrl.ActualWidth;
                double imageHeight = wmctrl.ActualHeight;
                double y = double.Parse(historyArea[1], CultureInfo.InvariantCulture);
                if (wmctrl.StartupSize != null)
                {
                    imageWidth = wmctrl.StartupSize.Value.Width;
                    imageHeight = wmctrl.StartupSize.Value.Height;
                }
                else if (wmctrl.ActualWidth > watermarkCanvas.ActualWidth)
                {
                    wmctrl.Width = watermarkCanvas.ActualWidth;
                    imageWidth = wmctrl.Width;
                }
                // Keeps the bottom edge inside the canvas. Example: canvas height 300, saved top
                // 280, control height 40 gives y = 260.
                if (imageHeight + double.Parse(historyArea[1], CultureInfo.InvariantCulture) > watermarkCanvas.ActualHeight)
                {
                    y = watermarkCanvas.ActualHeight - imageHeight;
                }
                // Wider than the saved box: the saved centre is kept by shifting left by half the
                // growth. Example: left 100, saved width 80, new width 120 gives deviation 20 and
                // x = 80, clamped at 0. If the right edge would overflow, the control is
                // right-aligned instead.
                if (imageWidth > double.Parse(historyArea[2], CultureInfo.InvariantCulture))
                {
                    double deviation = (imageWidth - double.Parse(historyArea[2], CultureInfo.InvariantCulture)) / 2;
                    if (watermarkCanvas.ActualWidth - double.Parse(historyArea[0], CultureInfo.InvariantCulture) - double.Parse(historyArea[2], CultureInfo.InvariantCulture) - deviation > 0)
                    {
                        double x = double.Parse(historyArea[0], CultureInfo.InvariantCulture) - deviation > 0 ? double.Parse(historyArea[0], CultureInfo.InvariantCulture) - deviation : 0;
                        WatermarkControlUpdate(wmctrl, x, y, imageWidth, imageHeight);
                    }
                    else
                    {
                        double x = watermarkCanvas.ActualWidth - imageWidth;
                        WatermarkControlUpdate(wmctrl, x, y, imageWidth, imageHeight);
                    }
                }
                else
                {
                    // Narrower or equal: centred inside the saved box. Example: left 100, saved
                    // width 80, new width 60 gives x = 110.
                    double x = double.Parse(historyArea[0], CultureInfo.InvariantCulture) + (double.Parse(historyArea[2], CultureInfo.InvariantCulture) - imageWidth) / 2;
                    WatermarkControlUpdate(wmctrl, x, y, imageWidth, imageHeight);
                }
            }
            else
            {
                // No saved area for this mode. The text first-load flag is still consumed, so a
                // later saved text area will be re-fitted rather than applied as stored.
                if (vm.WaterMarkRadio.Equals(RadioEnum.TextWaterMark) && firstLoad)
                {
                    firstLoad = false;
                }
                double imageWidth = wmctrl.ActualWidth;
                double imageHeight = wmctrl.ActualHeight;
                if (wmctrl.StartupSize != null)
                {
                    imageWidth = wmctrl.StartupSize.Value.Width;
                    imageHeight = wmctrl.StartupSize.Value.Height;
                }
                else
                {
                    // An image with no startup size gets a third of the canvas height and a width
                    // from ImageRatio, refit to the width if too wide. Example: canvas 600x300,
                    // ratio 4 gives 400x100; ratio 8 gives 800, so the width becomes 600 and the
                    // height 75.
                    if (!wmctrl.IsText)
                    {
                        imageHeight = watermarkCanvas.ActualHeight / 3;
                        imageWidth = wmctrl.ImageRatio * imageHeight;
                        if (imageWidth > watermarkCanvas.ActualWidth)
                        {
                            imageWidth = watermarkCanvas.ActualWidth;
                            imageHeight = imageWidth / wmctrl.ImageRatio;
                        }
                    }
                    else if (wmctrl.ActualWidth > watermarkCanvas.ActualWidth)
                    {
                        wmctrl.Width = watermarkCanvas.ActualWidth;
                        imageWidth = wmctrl.Width;
                    }
                }
                wmctrl.Width = imageWidth;
                wmctrl.Height = imageHeight;

                // InitiaWatermark is called in this class without a location, so StartupPos is
                // null here and the control is centred.
                double left = wmctrl.StartupPos != null ? wmctrl.StartupPos.Value.X : (watermarkCanvas.ActualWidth - imageWidth) / 2;
                Canvas.SetLeft(wmctrl, left);

                double top = wmctrl.StartupPos != null ? wmctrl.StartupPos.Value.Y : (watermarkCanvas.ActualHeight - imageHeight) / 2;
                Canvas.SetTop(wmctrl, top);

                // These bounds and the canvas size are the reference that Stretch rescales from
                // when the canvas resizes. SaveArea reads the left and top back from them.
                wmctrl.StretchSelfBounds = new Rect(left, top, imageWidth, imageHeight);
                wmctrl.StretchContainerSize = new System.Windows.Size(watermarkCanvas.ActualWidth, watermarkCanvas.ActualHeight);
            }
        }

        /// <summary>
        /// Keeps one control selected by clearing IsSelected on every other child.
        /// </summary>
        private void OnWatermarkControlSelected(object sender, EventArgs e)
        {
            if (sender is WatermarkControl)
            {
                selectedWatermarkCtrl = sender as WatermarkControl;
                foreach (var item in watermarkCanvas.Children)
                {
                    WatermarkControl wmctrl = item as WatermarkControl;
                    if (wmctrl != sender)
                    {
                        wmctrl.IsSelected = false;
                    }
                }
            }
        }

        /// <summary>
        /// On resize, each control first gets new movement limits, then is stretched to the new
        /// canvas size.
        /// </summary>
        private void watermarkCanvas_SizeChanged(object sender, System.Windows.SizeChangedEventArgs e)
        {
            foreach (var item in watermarkCanvas.Children)
            {
                WatermarkControl wmctrl = item as WatermarkControl;
                if (wmctrl != null)
                {
                    SetWatermarkMax(wmctrl);
                    wmctrl.Stretch(watermarkCanvas.ActualWidth, watermarkCanvas.ActualHeight);
                }
            }
        }

        private void ChoosePic_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            OpenFileDialog dialog = new OpenFileDialog();
            dialog.Filter = "Image Files|*.bmp;*.jpg;*.jpeg;*.png;*.gif;*.emf;*.wmf;*.exif;*.ico;*.tiff";
            dialog.CheckFileExists = true;
            dialog.Multiselect = false;

            if (dialog.ShowDialog() != true) return;

            // A new image in image mode drops the old image's saved area, so it gets default
            // centred sizing. In text mode the text placement is saved before the canvas is
            // cleared.
            if (vm.WaterMarkRadio == RadioEnum.PicWaterMark)
            {
                PicWaterMarkHistoryArea = "";
            }
            else
            {
                SaveArea();
            }
            // Disabled until loading succeeds or fails, so a second pick cannot start while one is
            // in progress.
            miWMImage.IsEnabled = false;

            Task.Factory.StartNew((filePath) =>
            {
                int orientation = 0;
                MemoryStream ms = new MemoryStream();
                try
                {
                    ChoosePicPath = filePath.ToString();
                    // The file is copied into memory so the decoder reads from the MemoryStream.
                    // The file stream is rewound after CopyTo left it at the end, so the
                    // orientation is read from the start.
                    using (var fs = System.IO.File.Open(filePath as string, FileMode.Open, FileAccess.Read))
                    {
                        fs.CopyTo(ms);
                        fs.Position = 0;
                        orientation = ImageHelper.GetOrientation(fs);
                        fs.Dispose();

                    }
                    // Rewinds so the image decoder reads from the first byte.
                    ms.Position = 0;
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error while opening image file: {0}, {1}.", filePath, ex.Message);
                    this.Dispatcher.Invoke(new Func<bool>(() => miWMImage.IsEnabled = true));
                    return;
                }
                // A positive orientation replaces the stream with the transformed image returned
                // by ImageHelper.
                if (orientation > 0)
                {
                    ms = ImageHelper.TransformImage(ms, orientation) as MemoryStream;
                }
                // The BitmapImage and canvas are only touched on the UI thread. Invoke blocks the
                // background task until this block finishes.
                this.Dispatcher.Invoke(new Action(() =>
                {
                    try
                    {
                        BitmapImage bi = new BitmapImage();
                        bi.BeginInit();
                        bi.StreamSource = ms;
                        bi.EndInit();
                        picWaterMark = bi;
                        if (bi.PixelHeight > 4000)
                        {
                            bi.DecodePixelHeight = 4000;
                        }
                        // Cleared first so the new image is the only watermark on the canvas.
                        watermarkCanvas.Children.Clear();

                        WatermarkControl watermark = new WatermarkControl(bi);
                        watermarkCanvas.Children.Add(watermark);
                        InitiaWatermark(watermark);
                        vm.FullScreenBtnEnabled = true;
                        bi = null;
                    }
                    catch (Exception ex)
                    {
                        log.ErrorFormat("Error while creating image watermark, {0}.", ex.Message);
                    }

                    // Reached after both success and a caught failure, so the menu item is always
                    // re-enabled here.
                    miWMImage.IsEnabled = true;
                }));

                ms = null;

            }, dialog.FileName);
        }

        private void FullScreen_Click(object sender, RoutedEventArgs e)
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel,WpsSendKey.click, "water_mark_fullscreen");
            // The current placement is saved first, so the strings passed on describe what is on
            // screen now.
            SaveArea();
            WaterMarkFullScreenDialogViewModel fs = new WaterMarkFullScreenDialogViewModel();
            fs.WaterMarkRadio = vm.WaterMarkRadio;
            if (vm.WaterMarkRadio == RadioEnum.PicWaterMark)
            {
                fs.ChoosePicPath = ChoosePicPath;
                fs.picWaterMark = picWaterMark;
                // The image area is scaled to screen pixels, while the text area is turned into
                // position ratios. UpdateArea later reverses the matching conversion.
                fs.PicWaterMarkHistoryArea = CalcCanvasArea(PicWaterMarkHistoryArea);
            }
            else
            {
                fs.WaterMarkText = vm.WaterMarkText;
                fs.WaterMarkFonts = vm.WaterMarkFonts;
                fs.TextWaterMarkHistoryArea = CalcCanvasTextArea(TextWaterMarkHistoryArea);
            }
            // These callbacks let the full-screen dialog write placements back or clear the
            // watermark here.
            fs.UpdateArea += UpdateArea;
            fs.ClearWM += ClearWM;
            fs.RECT = RECT;
            WaterMarkFullScreenDialogHelper.Show(vm, fs);
        }
        
        //加载水印信息
        private void LoadWaterMarkFile()
        {
            // Loads the saved image, if there is a path, and both placements, then rebuilds the
            // canvas. Any exception is logged, and the canvas keeps whatever was already on it.
            try
            {
                if (!string.IsNullOrEmpty(vm.WaterMarkPath))
                {
                    picWaterMark = ImageHelper.GetBitmapImage(vm.WaterMarkPath);
                    ChoosePicPath = vm.WaterMarkPath;
                }
                // Must be set before WaterMarkChange, because the controls it creates read these
                // strings in OnWatermarkControlLoaded.
                TextWaterMarkHistoryArea = vm.WaterMarkTextHistoryArea;
                PicWaterMarkHistoryArea = vm.WaterMarkHistoryArea;
                WaterMarkChange();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while LoadWaterMarkFile: {0}.", ex.Message);
            }
        }

        //保存水印
        private void SaveWaterMarkFile()
        {
            // The mode is recorded on a background thread, and canvas work is marshalled to the UI
            // thread. SaveTheChoose runs only after Invoke returns, so it sees the view-model
            // values set inside.
            Task.Factory.StartNew(new Action(() =>
            {
                AppSettings.WaterMarkDefaultRecord = (int)vm.WaterMarkRadio;
                this.Dispatcher.Invoke(new Action(() =>
                {
                    string HistoryArea = "";
                    // Takes the bounds of the last child, the single watermark. The string stays
                    // empty if the canvas is empty.
                    foreach (var item in watermarkCanvas.Children)
                    {
                        WatermarkControl wmctrl = item as WatermarkControl;
                        Rect r = wmctrl.StretchSelfBounds;
                        HistoryArea = string.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", r.Left, r.Top, wmctrl.ActualWidth, wmctrl.ActualHeight);
                    }

                    if (vm.WaterMarkRadio.Equals(RadioEnum.PicWaterMark))
                    {
                        // Copies the chosen image over a fixed file name under WaterMarkSavePath.
                        // This is skipped when the chosen file already is that copy.
                        if (!string.IsNullOrEmpty(ChoosePicPath) && ChoosePicPath != vm.WaterMarkSavePath + "watermarkpic.png")
                        {
                            System.IO.File.Copy(ChoosePicPath, vm.WaterMarkSavePath + "watermarkpic.png", true);
                            vm.WaterMarkPath = vm.WaterMarkSavePath + "watermarkpic.png";
                        }
                        vm.WaterMarkHistoryArea = HistoryArea;
                    }
                    else if (vm.WaterMarkRadio.Equals(RadioEnum.TextWaterMark))
                    {
                        // Text is persisted only when non-empty. The font settings are serialised
                        // to JSON under WaterMarkSavePath, and the returned path is stored.
                        if (!string.IsNullOrEmpty(vm.WaterMarkText))
                        {
                            string SavePath = JsonNewtonsoft.SaveJson(JsonNewtonsoft.ToJson(vm.WaterMarkFonts), vm.WaterMarkSavePath);
                            vm.WaterMarkTextPath = SavePath;
                            vm.WaterMarkTextHistoryArea = HistoryArea;
                        }
                    }
                }));
                SaveTheChoose();
            }));
        }

        private void WaterMarkChange()
        {
            // Rebuilds the canvas from the current mode. FullScreenBtnEnabled ends up true only if
            // a watermark was added.
            watermarkCanvas.Children.Clear();
            if (vm.WaterMarkRadio.Equals(RadioEnum.PicWaterMark) && picWaterMark != null)
            {
                if (picWaterMark != null)
                {
                    WatermarkControl watermark = new WatermarkControl(picWaterMark);
                    watermarkCanvas.Children.Add(watermark);
                    InitiaWatermark(watermark);
                    vm.FullScreenBtnEnabled = true;
                }
            }
            else if (vm.WaterMarkRadio.Equals(RadioEnum.TextWaterMark) && !string.IsNullOrEmpty(vm.WaterMarkText))
            {
                WatermarkControl watermark = new WatermarkControl(vm.WaterMarkText, vm.WaterMarkFonts.ChosenFont, vm.WaterMarkFonts.TextColor, true);
                watermarkCanvas.Children.Add(watermark);
                InitiaWatermark(watermark);
                vm.FullScreenBtnEnabled = true;
            }
            else
            {
                vm.FullScreenBtnEnabled = false;
            }
        }
        //保存水印范围
        private void SaveArea()
        {
            // Uses the last child. A control not yet laid out, with both sizes 0, is skipped so
            // the saved area is not overwritten with zeros.
            WatermarkControl watermark = null;
            foreach (var item in watermarkCanvas.Children)
            {
                watermark = item as WatermarkControl;
            }
            if (watermark != null)
            {
                Rect r = watermark.StretchSelfBounds;
                if (vm.WaterMarkRadio.Equals(RadioEnum.PicWaterMark))
                {
                    if (watermark.ActualWidth == 0 && watermark.ActualHeight == 0)
                    {
                        return;
                    }
                    PicWaterMarkHistoryArea = string.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", r.Left, r.Top, watermark.ActualWidth, watermark.ActualHeight);
                }
                else if (vm.WaterMarkRadio.Equals(RadioEnum.TextWaterMark))
                {
                    if (watermark.ActualWidth == 0 && watermark.ActualHeight == 0)
                    {
                        return;
                    }
                    TextWaterMarkHistoryArea = string.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", r.Left, r.Top, watermark.ActualWidth, watermark.ActualHeight);
                }
            }
        }
        //判断能不能设置监控源
        private bool SaveFile()
        {
            // Handed to the view model as SaveFile. It is true only while the canvas holds a
            // watermark.
            if (watermarkCanvas.Children.Count > 0)
            {
                return true;
            }
            return false;
        }
        //保存上次选择
        private void SaveTheChoose()
        {
            // Only the current mode's values are copied to AppSettings; the other mode's settings
            // are left as they were.
            if (vm.WaterMarkRadio == RadioEnum.TextWaterMark)
            {
                AppSettings.WaterMarkText = vm.WaterMarkText;
                AppSettings.WaterMarkTextPath = vm.WaterMarkTextPath;
                AppSettings.WaterMarkTextHistoryArea = vm.WaterMarkTextHistoryArea;
            }
            else if (vm.WaterMarkRadio == RadioEnum.PicWaterMark)
            {
                AppSettings.WaterMarkPath = vm.WaterMarkPath;
                AppSettings.WaterMarkHistoryArea = vm.WaterMarkHistoryArea;
            }
        }

        /// <summary>
        /// Sets an explicit size and canvas position, then records the bounds and container size
        /// that Stretch scales from.
        /// </summary>
        private void WatermarkControlUpdate(WatermarkControl wmc, double x, double y, double w, double h)
        {
            wmc.Width = w;
            wmc.Height = h;

            Canvas.SetLeft(wmc, x);
            Canvas.SetTop(wmc, y);

            // The requested w is stored, not the current ActualWidth, because the layout has not
            // applied the new Width yet.
            wmc.StretchSelfBounds = new Rect(x, y, w, h);
            wmc.StretchContainerSize = new Size(watermarkCanvas.ActualWidth, watermarkCanvas.ActualHeight);
        }
        #region
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);

            if (e.LeftButton == MouseButtonState.Pressed)
            {
                Point mousepos = e.GetPosition(mainGrid);

                // Only presses within the top 52 pixels of mainGrid drag the window.
                if (mousepos.Y < 52)
                {
                    DragMove();
                }
            }
        }

        protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
        {
            // Uses the preview event, so a left press anywhere outside every watermark deselects
            // them before child controls handle it.
            base.OnPreviewMouseDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                if (!CheckMouseEventInWatermark(ref e))
                {
                    foreach (var item in watermarkCanvas.Children)
                    {
                        var wmctrl = item as WatermarkControl;
                        if (wmctrl != null)
                        {
                            wmctrl.Deselect();
                        }
                    }
                }
            }
        }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);
            // Delete removes the watermark wherever focus is in the window; ClearWM saves its
            // placement first.
            if (e.Key == Key.Delete)
            {
                ClearWM();
            }
        }

        /// <summary>
        /// Hit-tests the press in each control's own coordinates, so any point from (0,0) up to but
        /// excluding ActualWidth/ActualHeight counts as inside.
        /// </summary>
        private bool CheckMouseEventInWatermark(ref MouseButtonEventArgs e)
        {
            foreach (var item in watermarkCanvas.Children)
            {
                var wmctrl = item as WatermarkControl;
                if (wmctrl != null)
                {
                    //MouseButtonEventArgs会自动转成相对wmctrl的坐标
                    var pos = e.GetPosition(wmctrl);
                    if (pos.X >= 0 && pos.Y >= 0 && pos.X < wmctrl.ActualWidth && pos.Y < wmctrl.ActualHeight)
                    {
                        return true;
                    }
                }
            }

            return false;
        }
        #endregion

        #region  图片水印功能类

        //初始化水印控件
        private void InitiaWatermark(WatermarkControl wmc, Point? location = null)
        {
            //设置水印控件初始显示位置，若为Null则显示于坐标Canvas中间
            wmc.StartupPos = location;
            // The Loaded handler is attached before the control is laid out, so placement runs on
            // its first load. The control starts selected, and its movement limits are taken from
            // the current canvas size.
            wmc.Loaded += OnWatermarkControlLoaded;
            wmc.Selected += OnWatermarkControlSelected;
            wmc.IsSelected = true;
            SetWatermarkMax(wmc);
        }
        //设置水印控件移动的范围
        private void SetWatermarkMax(WatermarkControl wmc)
        {
            // The control may move to the canvas's right and bottom edges.
            wmc.MaxMoveRight = watermarkCanvas.ActualWidth;
            wmc.MaxMoveBottom = watermarkCanvas.ActualHeight;
        }

        private WatermarkControl GetSelectedWatermarkControl()
        {
            // Re-scans the children only when the cached control is missing or no longer selected.
            // Otherwise the cached control is returned.
            if (selectedWatermarkCtrl == null || !selectedWatermarkCtrl.IsSelected)
            {
                selectedWatermarkCtrl = null;
                foreach (var item in watermarkCanvas.Children)
                {
                    var wmctrl = item as WatermarkControl;
                    if (wmctrl != null && wmctrl.IsSelected)
                    {
                        selectedWatermarkCtrl = wmctrl;
                        break;
                    }
                }
            }

            return selectedWatermarkCtrl;
        }

        //计算出全屏的位置在canvas中显示的位置
        private string CalcCanvasArea(string area)
        {
            // Scales canvas units to screen pixels. Example: RECT 1920x1080 and canvas 480x270
            // give factor 4, so "100,50,80,40" becomes "400,200,320,160".
            string[] areaArr = area.Split(',');
            double x = RECT.Width / watermarkCanvas.ActualWidth * Convert.ToDouble(areaArr[0], CultureInfo.InvariantCulture);
            double y = RECT.Height / watermarkCanvas.ActualHeight * Convert.ToDouble(areaArr[1], CultureInfo.InvariantCulture);
            double width = RECT.Width / watermarkCanvas.ActualWidth * Convert.ToDouble(areaArr[2], CultureInfo.InvariantCulture);
            double height = RECT.Height / watermarkCanvas.ActualHeight * Convert.ToDouble(areaArr[3], CultureInfo.InvariantCulture);
            return string.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", x, y, width, height);
        }

        //计算出canvas的比例用于全屏中显示
        private string CalcCanvasTextArea(string area)
        {
            // Turns a text position into fractions of the free space, using watermarkCanvas.Width
            // and Height. Example: width 480, control width 80, left 100 gives xScale 100/400 =
            // 0.25. xScale is 0 when there is no free width.
            string[] areaArr = area.Split(',');
            double x = watermarkCanvas.Width - double.Parse(areaArr[2], CultureInfo.InvariantCulture);
            double y = watermarkCanvas.Height - double.Parse(areaArr[3], CultureInfo.InvariantCulture);

            double xScale = x == 0 ? 0 : double.Parse(areaArr[0], CultureInfo.InvariantCulture) / x;
            double yScale = double.Parse(areaArr[1], CultureInfo.InvariantCulture) / y;
            return string.Format(CultureInfo.InvariantCulture, "{0},{1}", xScale, yScale);
        }

        private void UpdateArea(string area)
        {
            // Called back by the full-screen dialog with an area in the same form FullScreen_Click
            // sent for the current mode.
            if (vm.WaterMarkRadio == RadioEnum.PicWaterMark)
            {
                UpdatePicArea(area);
            }
            else
            {
                UpdateTextArea(area);
            }
        }

        private void UpdatePicArea(string area)
        {
            // The inverse of CalcCanvasArea. Example: factor 1/4 turns "400,200,320,160" into
            // "100,50,80,40". WaterMarkChange then rebuilds, and the new control's load applies
            // this area as stored.
            string[] areaArr = area.Split(',');
            double x = watermarkCanvas.ActualWidth / RECT.Width * Convert.ToDouble(areaArr[0], CultureInfo.InvariantCulture);
            double y = watermarkCanvas.ActualHeight / RECT.Height * Convert.ToDouble(areaArr[1], CultureInfo.InvariantCulture);
            double width = watermarkCanvas.ActualWidth / RECT.Width * Convert.ToDouble(areaArr[2], CultureInfo.InvariantCulture);
            double height = watermarkCanvas.ActualHeight / RECT.Height * Convert.ToDouble(areaArr[3], CultureInfo.InvariantCulture);
            PicWaterMarkHistoryArea = string.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", x, y, width, height);
            WaterMarkChange();
        }
        private void UpdateTextArea(string area)
        {
            // Ratios are applied to the current free space while each control keeps its size.
            // Example: canvas 480, control 80, ratio 0.25 gives x = 100, matching
            // CalcCanvasTextArea.
            string[] areaArr = area.Split(',');
            foreach (var item in watermarkCanvas.Children)
            {
                WatermarkControl wmctrl = item as WatermarkControl;

                double imageWidth = wmctrl.ActualWidth;
                double imageHeight = wmctrl.ActualHeight;

                double x = (watermarkCanvas.ActualWidth - imageWidth) * Convert.ToDouble(areaArr[0], CultureInfo.InvariantCulture);

                double y = (watermarkCanvas.ActualHeight - imageHeight) * Convert.ToDouble(areaArr[1], CultureInfo.InvariantCulture);

                WatermarkControlUpdate(wmctrl, x, y, imageWidth, imageHeight);
            }
        }

        private void ClearWM()
        {
            // The placement is saved before clearing so a new watermark can reuse it. Blanking the
            // text or dropping the image stops WaterMarkChange from rebuilding the watermark.
            SaveArea();
            watermarkCanvas.Children.Clear();
            if (vm.WaterMarkRadio.Equals(RadioEnum.TextWaterMark))
            {
                vm.WaterMarkText = "";
            }
            else if (vm.WaterMarkRadio.Equals(RadioEnum.PicWaterMark))
            {
                picWaterMark = null;
            }
            vm.FullScreenBtnEnabled = false;
        }

        #endregion
    }
}
