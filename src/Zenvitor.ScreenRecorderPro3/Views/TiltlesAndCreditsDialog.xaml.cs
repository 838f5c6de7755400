/*
 * A dialog that lets its view model obtain PNG snapshots of the head and tail preview grids
 * through two callbacks, which are hooked up once the window has loaded. Loading also puts the
 * caret at the end of four text boxes, and pressing the left button anywhere drags the window.
 * Each snapshot removes the grid's LayoutTransform, lays the grid out again at its current actual
 * size, renders it at 96 DPI and encodes it as PNG into a new MemoryStream. The transform is put
 * back whether or not rendering succeeds, and a failure is logged and yields null.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for TiltlesAndCreditsDialog.xaml
    /// </summary>
    public partial class TiltlesAndCreditsDialog : DialogOwnerWindow
    {
        private readonly ILog log = LogManager.GetLogger(typeof(TiltlesAndCreditsDialog));
        /// <summary>
        /// Set only in OnLoaded; if DataContext is not a TiltlesAndCreditsViewModel it stays null
        /// and no snapshot callback is ever registered.
        /// </summary>
        private TiltlesAndCreditsViewModel vm;

        public TiltlesAndCreditsDialog()
        {
            this.InitializeComponent();

            // DataContext is read at load time, so it has to be assigned before the window loads
            // for the callbacks to be wired.
            this.Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            vm = this.DataContext as TiltlesAndCreditsViewModel;
            if(vm != null)
            {
                vm.GetHeadImageCallback += OnGetHeadImage;
                vm.GetTailImageCallback += OnGetTailImage;
            }

            // Puts the caret after any existing text, so typing appends to it rather than
            // inserting at the start.
            beforeTitleText.SelectionStart      = beforeTitleText.Text.Length;
            beforeSubtitleText.SelectionStart   = beforeSubtitleText.Text.Length;
            endTitleText.SelectionStart         = endTitleText.Text.Length;
            endSubtitleText.SelectionStart      = endSubtitleText.Text.Length;
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // DragMove throws InvalidOperationException unless the left button is down, hence the
            // check.
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                DragMove();
            }
        }

        /// <summary>
        /// 获取开始制作字幕或者片尾字幕的界面的图片数据
        /// </summary>
        private MemoryStream OnGetHeadImage()
        {
            // The transform is removed so the capture is taken at unscaled layout size; finally
            // restores it even when rendering throws.
            Transform t = headImageGrid.LayoutTransform;
            headImageGrid.LayoutTransform = null;
            try
            {
                // Measuring and arranging at the grid's own ActualWidth/ActualHeight places it at
                // the origin, so the bitmap holds only the grid with no offset.
                Size size = new Size(headImageGrid.ActualWidth, headImageGrid.ActualHeight);
                headImageGrid.Measure(size);
                headImageGrid.Arrange(new Rect(size));

                // The int casts truncate, so a 640.7 x 360.4 grid gives a 640 x 360 bitmap; at 96
                // DPI one pixel equals one device-independent unit. A zero size makes this
                // constructor throw, which ends in the catch.
                var rtb = new RenderTargetBitmap((int)size.Width, (int)size.Height, 96, 96, PixelFormats.Pbgra32);
                rtb.Render(headImageGrid);

                var encoder = new PngBitmapEncoder();
                encoder.Frames.Add(BitmapFrame.Create(rtb));

                MemoryStream ms = new MemoryStream();
                encoder.Save(ms);
                // After Save the stream's Position is at the end of the written data, so a reader
                // must seek back to 0 first.
                return ms;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error getting render image: {0}.", ex.Message);
            }
            finally
            {
                headImageGrid.LayoutTransform = t;
            }

            // Reached only when the try block threw.
            return null;
        }

        /// <summary>
        /// 获取开始制作字幕或者片尾字幕的界面的图片数据
        /// </summary>
        private MemoryStream OnGetTailImage()
        {
            // Same steps as OnGetHeadImage, applied to tailImageGrid.
            Transform t = tailImageGrid.LayoutTransform;
            tailImageGrid.LayoutTransform = null;
            try
            {
                Size size = new Size(tailImageGrid.ActualWidth, tailImageGrid.ActualHeight);
                tailImageGrid.Measure(size);
                tailImageGrid.Arrange(new Rect(size));

                var rtb = new RenderTargetBitmap((int)size.Width, (int)size.Height, 96, 96, PixelFormats.Pbgra32);
                rtb.Render(tailImageGrid);

                var encoder = new PngBitmapEncoder();
                encoder.Frames.Add(BitmapFrame.Create(rtb));

                MemoryStream ms = new MemoryStream();
                encoder.Save(ms);
                return ms;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error getting render image: {0}.", ex.Message);
            }
            finally
            {
                tailImageGrid.LayoutTransform = t;
            }

            return null;
        }
    }
}
