/*
 * Shows the progress of a video upload whose state lives in a view model taken from DataContext,
 * and shows a QR code for the result. Loading hands the view model a QR-generation callback; first
 * render starts the upload. Minimizing through the button also minimizes the owner, and restoring
 * this window restores the owner. On close, upload duration, size, target and success are sent to
 * behavior statistics.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using Zenvitor.CommUtilities.Native;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System.IO;
using Zenvitor.CommUtilities.Services.RecCloud;
using QRCoder;
using System.Drawing.Imaging;
using Zenvitor.UI.Prompts;
using System.Drawing;
using System.Media;
using Brush = System.Windows.Media.Brush;
using Brushes = System.Windows.Media.Brushes;
using Color = System.Windows.Media.Color;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class VideoUploadWindow
    {
        VideoUploadViewModelBase VM;
        WindowState ownerBeforeState;

        public VideoUploadWindow()
        {
            InitializeComponent();
            Icon = MainWindow.Instance.Icon;
            this.Loaded += OnLoaded;
            this.WindowStartupLocation = WindowStartupLocation.CenterOwner;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Only a VideoUploadViewModel is accepted here, so another VideoUploadViewModelBase
            // gets no QR callback. Loaded fires before ContentRendered, so the callback is set
            // before the upload starts.
            VM = this.DataContext as VideoUploadViewModel;
            if (VM != null)
                VM.GenerateQRCode = GenerateQRCode;
        }

        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);

            // Falls back to the base type so the upload still starts when the Loaded cast found
            // nothing.
            if (VM == null)
                VM = this.DataContext as VideoUploadViewModelBase;

            VM?.UploadStart();
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);

            if (e.LeftButton == MouseButtonState.Pressed)
                DragMove();
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);

            // With no view model, time and size are "0", upload_to is null and success is "false",
            // since null never equals NoError.
            var dic = new Dictionary<string, string>();
            dic.Add("upload_file_time", VM?.Duration.ToString() ?? "0");
            dic.Add("upload_file_size", VM?.Size.ToString() ?? "0");
            dic.Add("upload_to", VM?.Tag);
            if (VM?.ErrorCode == ResultStatue.NoError)
            {
                dic.Add("upload_file_successful", "true");
            }
            else
            {
                dic.Add("upload_file_successful", "false");
            }
            

            BehaviorStatistics.RealTimeSetDataNew(dic);
        }

        protected override void OnStateChanged(EventArgs e)
        {
            base.OnStateChanged(e);

            // Runs on every non-minimized state change. ownerBeforeState is Normal until the
            // minimize button has stored another value.
            if (WindowState != WindowState.Minimized && Owner != null)
                Owner.WindowState = ownerBeforeState;
        }

        void BtnMin_Click(object sender, RoutedEventArgs e)
        {
            SystemCommands.MinimizeWindow(this);
            if (Owner != null)
            {
                // The owner's state is stored before minimizing it, so OnStateChanged can put it
                // back.
                ownerBeforeState = Owner.WindowState;
                Owner.WindowState = WindowState.Minimized;
            }
        }

        void GenerateQRCode()
        {
            // The code encodes the play URL together with the account's uid and token.
            string url = CommProductInfo.GetUrlWithLoginInfo(VM.VideoPlayUrl, Account.Uid, Account.ApiToken);
            var qrGenerator = new QRCodeGenerator();
            var qr = qrGenerator.CreateQrCode(url, QRCodeGenerator.ECCLevel.Q);
            var qrBmp = new QRCode(qr);
            // Each QR module is drawn 20 pixels wide, and ECC level Q lets the code survive some
            // damage.
            var qrImage = qrBmp.GetGraphic(20);


            using (var stream = new MemoryStream())
            {
                qrImage.Save(stream, ImageFormat.Png);
                stream.Position = 0;

                var bitmapImage = new System.Windows.Media.Imaging.BitmapImage();
                bitmapImage.BeginInit();
                // OnLoad decodes the whole PNG during EndInit, so the image stays usable after the
                // using block disposes the stream.
                bitmapImage.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad;
                bitmapImage.StreamSource = stream;
                bitmapImage.EndInit();

                qrcodeImage.Source = bitmapImage;
            }
        }

        void btnCopyQrcode_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var qrcodeSource = qrcodeImage.Source;
                // Make a DrawingVisual to make a screen
                // representation of the Visual.
                var dVisual = new System.Windows.Media.DrawingVisual();

                using (var dc = dVisual.RenderOpen())
                {
                    // Make a rectangle the size of the Visual.
                    dc.DrawImage(qrcodeSource, new Rect(0, 0, qrcodeSource.Width, qrcodeSource.Height));
                }

                // Renders at the source's Width and Height at 96 DPI. The int cast truncates
                // fractional sizes.
                var target = new System.Windows.Media.Imaging.RenderTargetBitmap((int)qrcodeSource.Width, (int)qrcodeSource.Height,
                                                                                  96, 96, System.Windows.Media.PixelFormats.Default);
                target.Render(dVisual);

                var bmp = System.Windows.Media.Imaging.BitmapFrame.Create(target);
                System.Windows.Clipboard.SetImage(bmp);

                // Cancel runs only after the clipboard write succeeds. Any exception is swallowed,
                // and the window then stays open.
                VM.CancelCommand.Execute(null);
            }
            catch(Exception)
            {}
        }
    }
}
