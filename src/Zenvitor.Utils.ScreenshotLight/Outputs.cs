using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight
{
    /// <summary>
    /// Where a finished screenshot goes: a file, the printer, the pin window, a share.
    /// </summary>
    interface IDestionation : IDisposable
    {
        /// <summary>True when the image reached the destination.</summary>
        bool Export(ISurface surface, bool addWaterMark);
    }

    /// <summary>The image file formats; the name is the file extension.</summary>
    enum OutputFormat { png, bmp, jpg, gif, tiff }

    class OutputSettings
    {
        public OutputSettings()
        {
            Format = OutputFormat.png;
            JPGQuality = 80;
        }

        public OutputFormat Format { get; set; }

        public int JPGQuality { get; set; }

        /// <summary>The format named (any case, "jpeg" and "tif" too); png when unknown.</summary>
        public static OutputFormat GetFormatFromName(string name)
        {
            name = (name ?? "").Trim().TrimStart('.').ToLowerInvariant();
            if (name == "jpeg") name = "jpg";
            if (name == "tif") name = "tiff";
            OutputFormat format;
            return Enum.TryParse(name, out format) && Enum.IsDefined(typeof(OutputFormat), format) ? format : OutputFormat.png;
        }

        public static OutputFormat GetFormatFromFileName(string fileName)
        {
            return GetFormatFromName(Path.GetExtension(fileName ?? ""));
        }
    }

    static class ImageOutput
    {
        /// <summary>
        /// Saves the surface's export image; the folder is created when missing. With overwrite
        /// off, an existing file is kept and false returned. Failures are logged, not thrown.
        /// </summary>
        public static bool Save(ISurface surface, string path, bool overwrite, OutputSettings settings)
        {
            try
            {
                if (!overwrite && File.Exists(path))
                {
                    return false;
                }
                string dir = Path.GetDirectoryName(path);
                if (!string.IsNullOrEmpty(dir))
                {
                    Directory.CreateDirectory(dir);
                }
                using (Image image = surface.GetImageForExport())
                {
                    if (settings.Format == OutputFormat.jpg)
                    {
                        ImageCodecInfo codec = ImageCodecInfo.GetImageEncoders().First(c => c.FormatID == ImageFormat.Jpeg.Guid);
                        using (var parameters = new EncoderParameters(1))
                        {
                            parameters.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, settings.JPGQuality);
                            image.Save(path, codec, parameters);
                        }
                    }
                    else
                    {
                        image.Save(path, GetImageFormat(settings.Format));
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                Logger.ErrorFormat("Failed to save image to {0}, {1}.", path, e.Message);
                return false;
            }
        }

        private static ImageFormat GetImageFormat(OutputFormat format)
        {
            switch (format)
            {
                case OutputFormat.bmp: return ImageFormat.Bmp;
                case OutputFormat.gif: return ImageFormat.Gif;
                case OutputFormat.tiff: return ImageFormat.Tiff;
                case OutputFormat.jpg: return ImageFormat.Jpeg;
                default: return ImageFormat.Png;
            }
        }
    }

    /// <summary>A finished image standing as a surface, for outputs given a changed copy.</summary>
    class ImageSurface : ISurface
    {
        private readonly Image image;

        public ImageSurface(Image image, string imageName)
        {
            this.image = image;
            ImageName = imageName;
        }

        public string ImageName { get; private set; }

        public Image GetImageForExport()
        {
            return ImageOperator.Clone(image);
        }

        public void Dispose()
        {
            image.Dispose();
        }
    }

    /// <summary>
    /// The trial mark: the image watermark (when the host chose one) or the watermark text (else
    /// the host's name, else the program's), laid over the middle of the image.
    /// </summary>
    static class WaterMarkHelper
    {
        public static ISurface CreateSurfaceWithWaterMark(ISurface surface)
        {
            Image image = surface.GetImageForExport();
            AddWaterMark(image);
            return new ImageSurface(image, surface.ImageName);
        }

        public static void AddWaterMark(Image image)
        {
            if (image == null)
            {
                return;
            }
            using (Graphics graphics = Graphics.FromImage(image))
            {
                graphics.SmoothingMode = SmoothingMode.HighQuality;
                Image mark = Initialization.UseImageWatermark ? Initialization.WatermarkImage : null;
                if (mark != null)
                {
                    float scale = Math.Min(1f, Math.Min(image.Width / 2f / mark.Width, image.Height / 2f / mark.Height));
                    var size = new SizeF(mark.Width * scale, mark.Height * scale);
                    graphics.DrawImage(mark, new RectangleF((image.Width - size.Width) / 2, (image.Height - size.Height) / 2, size.Width, size.Height));
                    return;
                }
                string text = !string.IsNullOrEmpty(Initialization.WatermarkText) ? Initialization.WatermarkText
                    : !string.IsNullOrEmpty(Initialization.AppName) ? Initialization.AppName : Application.ProductName;
                float fontSize = Math.Max(8f, Math.Min(image.Width / 20f, image.Height / 4f));
                using (Font font = new Font(SystemFonts.CaptionFont.FontFamily, fontSize, FontStyle.Bold, GraphicsUnit.Pixel))
                using (Brush shadow = new SolidBrush(Color.FromArgb(160, Color.Black)))
                using (Brush fore = new SolidBrush(Color.FromArgb(200, Color.White)))
                {
                    var rect = new RectangleF(0, 0, image.Width, image.Height);
                    graphics.DrawString(text, font, shadow, new RectangleF(2, 2, image.Width, image.Height), StrFormat.BothCentered);
                    graphics.DrawString(text, font, fore, rect, StrFormat.BothCentered);
                }
            }
        }
    }

    /// <summary>Prints the image fitted to the page on the chosen printer.</summary>
    class PrintProcessor : IDisposable
    {
        private readonly Image image;

        public PrintProcessor(ISurface surface)
        {
            image = surface.GetImageForExport();
        }

        public bool Print()
        {
            using (var document = new PrintDocument())
            using (var dialog = new PrintDialog { Document = document, UseEXDialog = true })
            {
                document.DocumentName = Initialization.AppName;
                if (dialog.ShowDialog() != DialogResult.OK)
                {
                    return false;
                }
                document.PrintPage += (o, e) =>
                {
                    Rectangle area = e.MarginBounds;
                    float scale = Math.Min(1f, Math.Min((float)area.Width / image.Width, (float)area.Height / image.Height));
                    e.Graphics.DrawImage(image, area.Left, area.Top, image.Width * scale, image.Height * scale);
                };
                document.Print();
                return true;
            }
        }

        public void Dispose()
        {
            image.Dispose();
        }
    }

    /// <summary>
    /// Sharing: the image is saved as a png in the temp folder first. The cloud goes through the
    /// upload dialog (the host's upload callback does the upload); the social sites get the same
    /// upload for their platform; e-mail opens the mail client with the file named.
    /// </summary>
    static class ShareImage
    {
        public enum SharePlatform { Cloud, Facebook, Twitter, GooglePlus, Pinterest, Email }

        public static void ToCloud(ISurface surface, Form callerForm) { Upload(SharePlatform.Cloud, surface, callerForm); }
        public static void ToFacebook(ISurface surface) { Upload(SharePlatform.Facebook, surface, null); }
        public static void ToTwitter(ISurface surface) { Upload(SharePlatform.Twitter, surface, null); }
        public static void ToGooglePlus(ISurface surface) { Upload(SharePlatform.GooglePlus, surface, null); }
        public static void ToPinterest(ISurface surface) { Upload(SharePlatform.Pinterest, surface, null); }

        public static void ToEmail(ISurface surface)
        {
            string path = SaveTemp(surface);
            if (path != null)
            {
                Process.Start("mailto:?subject=" + Uri.EscapeDataString(Path.GetFileName(path)) + "&body=" + Uri.EscapeDataString(path));
            }
        }

        private static void Upload(SharePlatform platform, ISurface surface, Form callerForm)
        {
            string path = SaveTemp(surface);
            if (path != null)
            {
                UploaderForm.UploadImage(platform, path, callerForm);
            }
        }

        private static string SaveTemp(ISurface surface)
        {
            string name = string.IsNullOrEmpty(surface.ImageName) ? FileNameProcessor.GenerateFileName() : surface.ImageName;
            string path = Path.Combine(Path.GetTempPath(), name + ".png");
            return ImageOutput.Save(surface, path, true, new OutputSettings()) ? path : null;
        }
    }

    /// <summary>Hands the file to the host's upload (Screenshot.OnScreenshotFileUploadCallback).</summary>
    static class UploadingForm
    {
        public static void Upload(ShareImage.SharePlatform platform, string filePath, string title, string password)
        {
            Logger.InfoFormat("Upload {0} to {1}.", filePath, platform);
            Screenshot.OnScreenshotFileUploadCallback?.Invoke(filePath);
        }
    }
}
