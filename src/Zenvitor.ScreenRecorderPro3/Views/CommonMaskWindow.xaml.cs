/*
 * Overlay window placed around a target window that points at two spots, TargetUpload and
 * TargetHD, each with a cloud image and a text label; any mouse release closes it. Callers must
 * set TargetWindow, TargetUpload and TargetHD before the window loads, because OnLoaded reads
 * them. Positions are set on a Canvas, measured from the left and the bottom. GDI+ measures the
 * label text to offset it horizontally.
 */
using Zenvitor.Utils.ScreenshotLight;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using Zenvitor.ScreenRecorderPro3.Helpers;


namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// CommonMaskWindow.xaml 的交互逻辑
    /// </summary>
    public partial class CommonMaskWindow : Window
    {
        public Rect TargetWindow { get; set; }
        public Rect TargetUpload { get; set; }
        public Rect TargetHD { get; set; }

        public CommonMaskWindow()
        {
            InitializeComponent();
            FontFamily = MediaFonts.FontFamilyDefault;
            Loaded += OnLoaded;
        }
        /// <summary>
        /// The preview event fires for a release over any child, so a click anywhere dismisses the
        /// overlay.
        /// </summary>
        protected override void OnPreviewMouseUp(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseUp(e);
            Close();
        }

        void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Pads the window 20 to the left and top, 41 on the right and 20 at the bottom of the
            // target.
            WindowExt.SetBounds(this, new Rect(TargetWindow.Left - 20,
                                               TargetWindow.Top - 20,
                                               TargetWindow.Width + 61,
                                               TargetWindow.Height + 40));

            Thickness p = gridRoot.Margin;

            double cloundOffsetLeft = 19;
            var cloundLeft = -4;
            var cloundWidth = 37;

            // Target left minus the grid's left margin; the -4 cloundLeft adds 4.
            Double marginLeft = TargetUpload.Left - p.Left - cloundLeft;
            // Distance from the bottom. For example, with height 600, target top 100 and bottom
            // margin 10, this gives 600-100-10-37+19 = 472.
            Double marginTop = TargetWindow.Height - TargetUpload.Top - p.Bottom - cloundWidth + cloundOffsetLeft;

            Canvas.SetLeft(imgUploadClound, marginLeft);
            Canvas.SetBottom(imgUploadClound, marginTop);

            // A 1x1 bitmap only supplies a Graphics object for MeasureString.
            var img = new System.Drawing.Bitmap(1, 1);
            var g = System.Drawing.Graphics.FromImage(img);
            System.Drawing.SizeF size;
            try
            {
                size = g.MeasureString(
                tbUploadText.Text,
                new System.Drawing.Font(
                    new System.Drawing.FontFamily(
                        DrawingFonts.GetFontFamilyName()),
                    14 /*font单位是磅， 1磅=4/3像素*/));
            }
            catch
            {
                size = g.MeasureString(
                tbUploadText.Text,
                new System.Drawing.Font(
                    "Microsoft YaHei",
                    14 /*font单位是磅， 1磅=4/3像素*/));
            }


            // Converts the measured width to device-independent units and adds 11. For example, a
            // width of 120 at scale 1.5 gives 80 + 7.33.
            double marginCenter = size.Width / DpiHelper.DpiScaleFactorX + 11 / DpiHelper.DpiScaleFactorX;

            // Moves the label left by the image width and half the text width, then 30 to the
            // right, and places it just above the image.
            Canvas.SetLeft(tbUploadText, marginLeft - imgUploadClound.ActualWidth - marginCenter / 2 + 30);
            Canvas.SetBottom(tbUploadText, marginTop + imgUploadClound.ActualHeight);

            Double hdMarginLeft = TargetHD.Left - p.Left - cloundLeft;
            Double hdMarginTop = TargetWindow.Height - TargetHD.Top - p.Bottom - cloundWidth + cloundOffsetLeft;

            Canvas.SetLeft(imgHDClound, hdMarginLeft);
            Canvas.SetBottom(imgHDClound, hdMarginTop);

            var imgHD = new System.Drawing.Bitmap(1, 1);
            var graphics = System.Drawing.Graphics.FromImage(imgHD);
            try
            {
                var sizeHD = graphics.MeasureString(
                tbHDText.Text,
                new System.Drawing.Font(
                    new System.Drawing.FontFamily(
                        DrawingFonts.GetFontFamilyName()),
                    14 /*font单位是磅， 1磅=4/3像素*/));
            }
            catch
            {
                var sizeHD = graphics.MeasureString(
                tbHDText.Text,
                new System.Drawing.Font(
                    "Microsoft YaHei",
                    14 /*font单位是磅， 1磅=4/3像素*/));
            }


            double marginCenterHD = size.Width / DpiHelper.DpiScaleFactorX + 11 / DpiHelper.DpiScaleFactorX;

            Canvas.SetLeft(tbHDText, hdMarginLeft - imgHDClound.ActualWidth - marginCenterHD / 2 - 30);
            // Places the HD label 45 units higher than the upload label relative to its own image.
            Canvas.SetBottom(tbHDText, hdMarginTop + imgHDClound.ActualHeight + 45);
            
            // The mask matches the target window's size, not the padded window bounds.
            MaskBorder.Width = TargetWindow.Width;
            MaskBorder.Height = TargetWindow.Height;
        }
    }
}
