/*
 * Loads images for WPF: named icons from the application's Resources/Images pack folder, plus
 * thumbnails and converted frames from files on disk or System.Drawing bitmaps. GetSvgImage and
 * GetPngImage share two static dictionaries keyed by the name exactly as passed, so a name that
 * loaded once is returned from memory afterwards. A PNG is tried first, and an SVG only when the
 * PNG is not listed in App.PngSourcePaths. File loaders copy the bytes into a MemoryStream before
 * decoding, and the HBITMAP converters free the GDI handle with DeleteObject once WPF has built
 * its own copy.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Resources = SharpVectors.Converters;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using SharpVectors.Converters;
using SharpVectors.Renderers.Wpf;
using Size = System.Windows.Size;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    /// <summary>
    /// 资源文件图片加载类，资源文件保存在 Recorder3/Resources/Images目录下
    /// </summary>
    internal static class ImageResFileHelper
    {
        // pack://application:,,,/Resources/Images/

        private static Dictionary<string, DrawingImage> svgImageDic = new Dictionary<string, DrawingImage>();

        /// <summary>
        /// Filled by GetPngImage (when cache is true) and by GetSvgImage, so both methods hand back
        /// the same instance for a name; keys are case-sensitive, so "Play" and "play" become
        /// separate entries.
        /// </summary>
        private static Dictionary<string, BitmapImage> pngImageDic = new Dictionary<string, BitmapImage>();

        /// <summary>
        /// One settings object shared by every FileSvgReader that CreateDrawingImage creates.
        /// </summary>
        private static WpfDrawingSettings settings = new WpfDrawingSettings();

        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(ImageResFileHelper));

        /// <summary>
        /// 从资源文件svg中加载DrawingImage
        /// </summary>
        /// <param name="fileName">svg文件名，不带.svg</param>
        /// <returns>DrawingImage</returns>
        public static ImageSource GetSvgImage(string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return null;
            }

            // Both caches are checked before any loading, so a name already cached as either kind
            // never reaches the resource lookup again.
            if (svgImageDic.ContainsKey(fileName))
            {
                return svgImageDic[fileName];
            }

            if (pngImageDic.ContainsKey(fileName))
            {
                return pngImageDic[fileName];
            }

            // A PNG wins over an SVG of the same name: ReadBitmapImage returns null unless the PNG
            // is listed, and only then is the SVG tried.
            var pngImage = ReadBitmapImage(fileName);
            if (pngImage != null)
            {
                pngImageDic.Add(fileName, pngImage);
                return pngImage;
            }

            // A null result is not cached, so a missing SVG is looked up, and logged, again on
            // every call.
            var drawingImage = CreateDrawingImage(fileName);

            if (drawingImage != null)
            {
                // 改为缓存，加快效果
                svgImageDic.Add(fileName, drawingImage);
            }

            return drawingImage;
        }

        /// <summary>
        /// 从资源文件png中加载BitmapImage
        /// </summary>
        /// <param name="fileName">png文件名，不带.png</param>
        /// <param name="cache">是否使用缓存</param>
        /// <returns>BitmapImage</returns>
        public static BitmapImage GetPngImage(string fileName, bool cache = true)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return null;
            }

            // With cache false the dictionary is neither read nor written, so each call decodes a
            // new image.
            if (cache && pngImageDic.ContainsKey(fileName))
            {
                return pngImageDic[fileName];
            }

            var pngImage = ReadBitmapImage(fileName);
            if (pngImage != null && cache)
            {
                pngImageDic.Add(fileName, pngImage);
            }

            return pngImage;
        }

        /// <summary>
        /// 读取视频文件首图
        /// </summary>
        /// <param name="tmpFilePath">文件路径</param>
        /// <returns>BitmapImage</returns>
        public static BitmapImage GetVideoFirstImage(string tmpFilePath)
        {
            if (File.Exists(tmpFilePath))
            {
                try
                {
                    var bi = new BitmapImage();
                    // FileShare.ReadWrite allows reading a file that another writer still has
                    // open; the bytes are copied to memory so the image's source does not depend
                    // on the file stream, which closes at the end of the using block.
                    using (Stream stream = File.Open(tmpFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {

                        MemoryStream memstr = new MemoryStream();
                        stream.CopyTo(memstr);
                        memstr.Position = 0;
                        bi.BeginInit();
                        bi.StreamSource = memstr;
                        // Only the height is set, so the width scales to keep the aspect ratio; a
                        // 1920x1080 frame decodes to about 178x100.
                        bi.DecodePixelHeight = 100;
                        bi.EndInit();
                    }
                    return bi;
                }
                catch (Exception e)
                {
                    // Any read or decode failure is logged as a warning and the method falls
                    // through to return null.
                    log.WarnFormat("Error while reading video first image: {0}, {1}.", tmpFilePath, e.Message);
                }
            }

            return null;
        }

        /// <summary>
        ///  读取截图文件首图
        /// </summary>
        /// <param name="tmpFilePath">文件路径</param>
        /// <returns>ImageSource</returns>
        public static ImageSource GetScreenshotFirstImage(string tmpFilePath)
        {
            if (File.Exists(tmpFilePath))
            {
                // ToBitmapImage also decodes at 100 pixels high, so this yields a thumbnail.
                return ToBitmapImage(tmpFilePath);
            }

            return null;
        }

        /// <summary>
        /// 读取文件为Bitmapimage
        /// </summary>
        /// <param name="imagePath">文件路径</param>
        /// <returns>Bitmapimage</returns>
        public static BitmapImage ToBitmapImage(this string imagePath)
        {
            // A missing file gives an empty, uninitialized BitmapImage rather than null, unlike
            // the other loaders here.
            if (!File.Exists(imagePath))
                return new BitmapImage();

            var bitmap = new BitmapImage();
            FileStream stream = new FileStream(imagePath, FileMode.Open, FileAccess.Read);
            var br = new BinaryReader(stream);
            // The whole file is read into a byte array and the file is closed before decoding, so
            // the image keeps no handle on the file.
            byte[] imgBytesIn = br.ReadBytes((int)stream.Length); //you now have image bytes
            stream.Close();

            MemoryStream ms = new MemoryStream(imgBytesIn);
            bitmap.BeginInit();
            bitmap.StreamSource = ms;
            bitmap.DecodePixelHeight = 100;
            bitmap.EndInit();
            return bitmap;
        }

        /// <summary>
        /// 将Bitmap转换成ImageSource
        /// </summary>
        /// <param name="bitmap">Bitmap</param>
        /// <returns>ImageSource</returns>
        public static BitmapImage BitmapToImageSource(Bitmap bitmap, int decodePixelWidth = 0)
        {
            using (MemoryStream memory = new MemoryStream())
            {
                // The bitmap is saved as BMP in memory and then disposed, so the caller's Bitmap
                // cannot be used after this call.
                bitmap.Save(memory, ImageFormat.Bmp);
                bitmap.Dispose();
                memory.Position = 0;
                BitmapImage bitmapimage = new BitmapImage();
                bitmapimage.BeginInit();
                bitmapimage.StreamSource = memory;
                // A width above 0 decodes a smaller picture, e.g. a screen thumbnail.
                if (decodePixelWidth > 0)
                    bitmapimage.DecodePixelWidth = decodePixelWidth;
                // OnLoad decodes the whole stream during EndInit; this is needed because the using
                // block disposes the MemoryStream right after the return.
                bitmapimage.CacheOption = BitmapCacheOption.OnLoad;
                bitmapimage.EndInit();
                return bitmapimage;
            }
        }

        //convert bitmap to BitmapImage
        public static BitmapImage ConvertBitmap(Bitmap bitmap)
        {
            // Unlike BitmapToImageSource, the source bitmap is not disposed and no cache option is
            // set, and this MemoryStream stays as the image's StreamSource.
            MemoryStream ms = new MemoryStream();
            bitmap.Save(ms, ImageFormat.Bmp);
            var ig = new BitmapImage();
            ig.BeginInit();
            ms.Seek(0, SeekOrigin.Begin);
            ig.StreamSource = ms;
            ig.EndInit();

            return ig;

        }

        /// <summary>
        /// Frees the GDI bitmap handle created by Bitmap.GetHbitmap; .NET does not release that
        /// handle by itself.
        /// </summary>
        [DllImport("gdi32")]
        static extern int DeleteObject(IntPtr o);

        public static ImageSource ImageSourceFromBitmap(Bitmap bmp)
        {
            // GetHbitmap creates a GDI object owned by the caller; the finally block deletes it
            // even if the WPF conversion throws.
            var handle = bmp.GetHbitmap();
            try
            {
                return Imaging.CreateBitmapSourceFromHBitmap(
                     handle,
                     IntPtr.Zero,
                     System.Windows.Int32Rect.Empty,
                      BitmapSizeOptions.FromEmptyOptions());
            }
            finally { DeleteObject(handle); }
        }

        /// <summary>
        /// Reads the file through System.Drawing, re-encodes it as JPEG in memory and decodes that
        /// into a BitmapImage; returns null when the file does not exist.
        /// </summary>
        public static BitmapImage GetBitmapImage(string fileName)
        {
            if (!File.Exists(fileName))
            {
                return null;
            }

            using (FileStream fs = new FileStream(fileName, FileMode.Open, FileAccess.Read))
            using (System.Drawing.Image img = System.Drawing.Image.FromStream(fs))
            {
                MemoryStream ms = new MemoryStream();
                img.Save(ms, ImageFormat.Jpeg);
                ms.Position = 0;
                BitmapImage bitmapImage = new BitmapImage();
                bitmapImage.BeginInit();
                bitmapImage.StreamSource = ms;
                bitmapImage.CacheOption = BitmapCacheOption.OnLoad;
                bitmapImage.EndInit();
                // Freezing makes the image read-only, so it can be used on threads other than the
                // one that created it.
                bitmapImage.Freeze();
                return bitmapImage;
            }
        }

        /// <summary>
        /// Reads the file fully into a byte array and builds the image from a MemoryStream, so the
        /// file handle is closed when the method returns.
        /// </summary>
        private static System.Drawing.Image GetImage(string filePath)
        {
            if (!File.Exists(filePath))
            {
                return null;
            }
            using (FileStream fs = new FileStream(filePath, FileMode.Open))
            {
                byte[] afterDecByteArr = new byte[fs.Length];
                fs.Read(afterDecByteArr, 0, afterDecByteArr.Length);
                MemoryStream ms = new MemoryStream(afterDecByteArr);

                if (ms != null)
                {
                    return System.Drawing.Image.FromStream(ms);
                }
            }
            return null;
        }

        public static BitmapSource ToBitmapSource(Bitmap bitmap)
        {
            // Same conversion as ImageSourceFromBitmap; the handle is deleted once
            // CreateBitmapSourceFromHBitmap has returned its copy.
            IntPtr handle = bitmap.GetHbitmap();
            var result = Imaging.CreateBitmapSourceFromHBitmap(handle, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
            DeleteObject(handle);
            return result;
        }

        /// <summary>
        /// 根据文件名创建DrawingImage
        /// </summary>
        /// <param name="fileName">资源文件名</param>
        /// <returns>DrawingImage</returns>
        private static DrawingImage CreateDrawingImage(string fileName)
        {
            try
            {
                // fileName comes without extension; ".svg" is appended and the file is resolved as
                // a resource inside the application assembly.
                var streamInfo = Application.GetResourceStream(new Uri($"pack://application:,,,/Resources/Images/{fileName}.svg"));
                // A resource that cannot be found is logged as a warning and yields null.
                if (streamInfo == null)
                {
                    log.WarnFormat("StreamResourceInfo not found for svg {0}", fileName);
                    return null;
                }

                using (streamInfo.Stream)
                {
                    using (streamInfo.Stream)
                    {
                        using (var reader = new SharpVectors.Converters.FileSvgReader(settings, false))
                        {
                            var drawing = reader.Read(streamInfo.Stream);
                            if (drawing != null)
                            {
                                return new DrawingImage(drawing);
                            }
                            else
                            {
                                log.WarnFormat("Null drawing group for svg {0}.", fileName);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Resource lookup or parse errors are logged as errors and end in the null return
                // below.
                log.ErrorFormat("Error while loading svg file: {0}, {1}.", fileName, e.Message);
            }

            return null;
        }

        private static BitmapImage ReadBitmapImage(string fileName)
        {
            // The lowercased relative path is checked against App.PngSourcePaths, so names absent
            // from that set return null without touching the resources; the URI below keeps the
            // caller's case.
            var path = $"resources/images/{fileName.ToLower()}.png";
            if (!App.PngSourcePaths.Contains(path))
            {
                return null;
            }

            try
            {
                return new BitmapImage(new Uri($"pack://application:,,,/Resources/Images/{fileName}.png"));
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error while loading png file: {0}, {1}.", fileName, e.Message);
            }

            return null;
        }
    }
}
