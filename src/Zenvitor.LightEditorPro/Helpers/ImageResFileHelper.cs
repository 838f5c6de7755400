/*
 * Resolves image names or file paths to WPF image sources and caches them in static dictionaries
 * that live for the whole process and are never cleared. GetSvgImage tries an embedded PNG first,
 * but only if App.PngSourcePaths lists it. It then tries an SVG, taken from disk when the name is
 * an existing path or else from the embedded Resources/Images folder, and renders it with
 * SharpVectors into a DrawingImage. The other methods turn GDI+ bitmaps into WPF sources through
 * an HBITMAP, which is freed with DeleteObject, and cut centred thumbnail crops with an 80:56
 * aspect ratio. Load failures are logged and reported as null rather than thrown.
 */
using log4net;
using Microsoft.Win32;
using SharpVectors.Converters;
using SharpVectors.Renderers.Wpf;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Effects;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class ImageResFileHelper
    {
        /// <summary>
        /// Rendered SVGs, keyed by the exact string passed to GetSvgImage; entries are added once
        /// and never replaced or removed.
        /// </summary>
        private static Dictionary<string, DrawingImage> svgImageDic = new Dictionary<string, DrawingImage>();

        /// <summary>
        /// Shared by GetSvgImage and GetPngImage, so a PNG cached through either method is returned
        /// by both. Keys keep the caller's casing, so "Play" and "play" become separate entries
        /// even though they pass the same lookup in ReadBitmapImage.
        /// </summary>
        private static Dictionary<string, BitmapImage> pngImageDic = new Dictionary<string, BitmapImage>();

        /// <summary>
        /// A single settings object is handed to every FileSvgReader created below.
        /// </summary>
        private static WpfDrawingSettings settings = new WpfDrawingSettings();

        private static ILog log = LogManager.GetLogger(typeof(ImageResFileHelper));

        /// <summary>
        /// GetHbitmap allocates a GDI bitmap that the managed Bitmap does not own, so each
        /// conversion below frees it here after WPF has copied the pixels.
        /// </summary>
        [DllImport("gdi32")]
        private static extern int DeleteObject(IntPtr o);

        /// <summary>
        /// Lookup order: SVG cache, PNG cache, embedded PNG, then SVG. An empty name or a name that
        /// loads in neither format gives null, and that failure is not cached, so the load is
        /// retried on every call.
        /// </summary>
        public static ImageSource GetSvgImage(string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return null;
            }
            if (svgImageDic.ContainsKey(fileName))
            {
                return svgImageDic[fileName];
            }
            if (pngImageDic.ContainsKey(fileName))
            {
                return pngImageDic[fileName];
            }
            // When both a listed PNG and an SVG exist under the same name, the PNG wins.
            BitmapImage bitmapImage = ReadBitmapImage(fileName);
            if (bitmapImage != null)
            {
                pngImageDic.Add(fileName, bitmapImage);
                return bitmapImage;
            }
            DrawingImage drawingImage = CreateDrawingImage(fileName);
            if (drawingImage != null)
            {
                svgImageDic.Add(fileName, drawingImage);
            }

            return drawingImage;
        }

        /// <summary>
        /// With cache false the dictionary is neither read nor written, so each call builds a new
        /// BitmapImage from the resource.
        /// </summary>
        public static BitmapImage GetPngImage(string fileName, bool cache = true)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return null;
            }
            if (cache && pngImageDic.ContainsKey(fileName))
            {
                return pngImageDic[fileName];
            }
            BitmapImage bitmapImage = ReadBitmapImage(fileName);
            if (bitmapImage != null && cache)
            {
                pngImageDic.Add(fileName, bitmapImage);
            }

            return bitmapImage;
        }

        /// <summary>
        /// Copies the whole file into memory so that the decoded image does not keep a handle on
        /// it. FileShare.ReadWrite lets the file be read while another process is still writing it.
        /// </summary>
        public static BitmapImage GetVideoFirstImage(string tmpFilePath)
        {
            if (File.Exists(tmpFilePath))
            {
                try
                {
                    BitmapImage bitmapImage = new BitmapImage();
                    using (Stream tempStream = System.IO.File.Open(tmpFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        MemoryStream memoryStream = new MemoryStream();
                        tempStream.CopyTo(memoryStream);
                        // Rewinds the copied stream so the decoder starts at the first byte rather
                        // than at the end left by CopyTo.
                        memoryStream.Position = 0;
                        bitmapImage.BeginInit();
                        // The MemoryStream is left open because the BitmapImage reads from it.
                        bitmapImage.StreamSource = memoryStream;
                        bitmapImage.EndInit();
                    }
                    return bitmapImage;
                }
                catch (Exception ex)
                {
                    log.WarnFormat("Error while reading video first image: {0}, {1}.", tmpFilePath, ex.Message);
                }
            }

            return null;
        }

        public static ImageSource GetScreenshotFirstImage(string tmpFilePath)
        {
            if (File.Exists(tmpFilePath))
            {
                try
                {
                    System.Drawing.Bitmap img = new System.Drawing.Bitmap(tmpFilePath);
                    var hBitmap = img.GetHbitmap();
                    // The managed Bitmap can be disposed before the conversion because the HBITMAP
                    // is a separate GDI copy of its pixels.
                    img.Dispose();
                    var souce = Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
                    DeleteObject(hBitmap);

                    return souce;
                }
                catch (Exception ex)
                {
                    log.WarnFormat("Error while reading video first image: {0}, {1}.", tmpFilePath, ex.Message);
                }
            }
            return null;
        }

        /// <summary>
        /// Crops the largest centred region with an 80:56 aspect ratio. The crop keeps the source
        /// resolution and is not scaled down to 80 by 56 pixels.
        /// </summary>
        public static ImageSource GetListThumImage (string tmpFilePath)
        {
            if (File.Exists(tmpFilePath))
            {
                try
                {
                    System.Drawing.Bitmap imgB = new System.Drawing.Bitmap(tmpFilePath);
                    //计算截图的宽度和高度
                    int imageWidth = imgB.Width;
                    int imageHeight = imgB.Height;
                    //截取目标截图宽度80，高度56
                    const double dTargetWidth = 80.0;
                    const double dTargetHeight = 56.0;

                    //截取的结(width, height)即是最终裁剪的头图（width=80,height=56）
                    int width, height;
                    // The target ratio is about 1.43. A 1000x1000 image (ratio 1) is narrower, so
                    // it keeps width 1000 and gets height (int)(1000*0.7)=700. A 1920x1080 image
                    // (ratio 1.78) is wider, so it keeps height 1080 and gets width
                    // (int)1542.86=1542.
                    if (dTargetWidth * 1.0 / dTargetHeight > imageWidth * 1.0 / imageHeight)
                    {
                        width = imageWidth;
                        height = (int)(width * (dTargetHeight * 1.0 / dTargetWidth));
                    }
                    else
                    {
                        height = imageHeight;
                        width = (int)(height * (dTargetWidth * 1.0 / dTargetHeight));
                    }
                    // Integer halving centres the crop: 1920x1080 gives x=(1920-1542)/2=189 and
                    // y=0, and an odd leftover pixel falls on the right or bottom.
                    int imageX = (imageWidth - width) / 2;
                    int imageY = (imageHeight - height) / 2;
                    System.Drawing.Rectangle imageRect = new System.Drawing.Rectangle(imageX, imageY, width, height);
                    System.Drawing.Bitmap img = imgB.Clone(imageRect, imgB.PixelFormat);
                    var hBitmap = img.GetHbitmap();
                    img.Dispose();
                    imgB.Dispose();
                    var souce = Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
                    
                    DeleteObject(hBitmap);

                    return souce;
                }
                catch (Exception ex)
                {
                    log.WarnFormat("Error while reading video first image: {0}, {1}.", tmpFilePath, ex.Message);
                }
            }
            return null;
        }

        /// <summary>
        /// The caller keeps ownership of the bitmap; only the temporary HBITMAP is released here.
        /// </summary>
        public static BitmapSource ToBitmapSource(System.Drawing.Bitmap bitmap)
        {
            IntPtr handle = bitmap.GetHbitmap();
            var destSource =
                 System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(handle, IntPtr.Zero,
                 System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
            DeleteObject(handle);
            return destSource;
        }

        /// <summary>
        /// An existing file path is read from disk; any other string is treated as a resource name
        /// under Resources/Images with ".svg" appended. Any exception is logged and turned into
        /// null.
        /// </summary>
        private static DrawingImage CreateDrawingImage(string fileName)
        {            
            try
            {
                if (File.Exists(fileName))
                {
                    return CreateDrawingImage2(fileName);
                }
                // For example, "play" becomes .../component/Resources/Images/play.svg.
                string str = "pack://application:,,,/Zenvitor.LightEditorPro;component/Resources/Images/" + ((fileName + ".svg"));
                System.Windows.Resources.StreamResourceInfo streamResourceInfo = Application.GetResourceStream(new Uri(str));
                if (streamResourceInfo == null)
                {
                    log.WarnFormat("StreamResourceInfo not found for svg {0}", fileName);
                    return null;
                }
                using (streamResourceInfo.Stream)
                {
                    using (streamResourceInfo.Stream)
                    {
                        using (FileSvgReader fileSvgReader = new FileSvgReader(settings, false))
                        {                        
                            DrawingGroup drawingGroup = fileSvgReader.Read(streamResourceInfo.Stream);
                            // A null drawing is logged and falls through to the final return of
                            // null.
                            if (drawingGroup != null)
                            {
                                return new DrawingImage(drawingGroup);
                            }
                            log.WarnFormat("Null drawing group for svg {0}.", fileName);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.WarnFormat("Error while loading svg file: {0}, {1}.", fileName, ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Reads and renders an SVG from disk, returning null after logging if parsing throws or
        /// yields no drawing.
        /// </summary>
        private static DrawingImage CreateDrawingImage2(string fileName)
        {
            try
            {
                Stream stream = null;
                if (File.Exists(fileName))
                {
                    stream = File.OpenRead(fileName);
                }
                using (stream)
                {
                    using (FileSvgReader fileSvgReader = new FileSvgReader(settings, false))
                    {
                        DrawingGroup drawingGroup = fileSvgReader.Read(stream);
                        if (drawingGroup != null)
                        {
                            return new DrawingImage(drawingGroup);
                        }
                        log.WarnFormat("Null drawing group for svg {0}.", fileName);
                    }
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while loading svg file: {0}, {1}.", fileName, ex.Message);
            }
            return null;
        }

        /// <summary>
        /// PNG loading is gated on the manifest: the name is lowercased into
        /// "resources/images/&lt;name&gt;.png" and checked against App.PngSourcePaths. An unlisted
        /// name returns null without building a pack URI, which lets GetSvgImage go on to try the
        /// SVG.
        /// </summary>
        private static BitmapImage ReadBitmapImage(string fileName)
        {
            string resourcePath = string.Format("resources/images/{0}.png", fileName.ToLower());
            if (!App.PngSourcePaths.Contains(resourcePath))
            {
                return null;
            }
            try
            {
                // The URI is built from the name as given, not from the lowercased form used in
                // the check above.
                return new BitmapImage(new Uri("pack://application:,,,/Zenvitor.LightEditorPro;component/Resources/Images/" + fileName + ".png"));
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while loading png file: {0}, {1}.", fileName, ex.Message);
            }
            return null;
        }
    }
}
