/*
 * Loads, resizes, letterboxes, rotates and saves images. GDI+ (System.Drawing) does the file
 * output and compositing, and WPF imaging does orientation and encoding. The SaveImageToTempFile
 * overloads decode a stream, stretch it to a target size when needed and write a PNG.
 * SaveLetterboxedImageToTempFile fits an image onto a black canvas and can add a centered
 * watermark. Title cards and a circular camera mask are returned as in-memory bitmaps that the
 * caller owns. GetOrientation turns a photo's orientation tag into degrees that the TransformImage
 * overloads accept. Most methods catch exceptions, log them through the shared log field and
 * return null, an empty string, false or 0 instead of throwing.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Zenvitor.ScreenRecorderPro3.Drawing;
using System.Text.RegularExpressions;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    public static class ImageHelper
    {
        /// <summary>
        /// Returns the path of a new PNG in the temp folder. Returns null when the stream is null
        /// or when decoding or saving fails. The name is a fresh GetTempFileName result with .png
        /// appended, so every call gets its own file.
        /// </summary>
        public static string SaveImageToTempFile(MemoryStream imageStream, int width, int height)
        {
            if (imageStream == null)
            {
                return null;
            }

            try
            {
                string tempPath = Path.GetTempFileName() + ".png";
                using (Image imgSrc = Image.FromStream(imageStream))
                {
                    // A source that already has the requested size is saved unchanged. Any other
                    // source is stretched to exactly width by height with no aspect correction, so
                    // an 800x600 source asked for at 400x400 comes out squashed.
                    if (imgSrc.Width == width && imgSrc.Height == height)
                    {
                        imgSrc.Save(tempPath, ImageFormat.Png);
                    }
                    else
                    {
                        using (Bitmap bmpDest = new Bitmap(width, height))
                        {
                            using (Graphics g = Graphics.FromImage(bmpDest))
                            {
                                g.DrawImage(imgSrc, 0, 0, width, height);
                            }
                            bmpDest.Save(tempPath, ImageFormat.Png);
                        }
                    }
                }

                return tempPath;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while create watermark temp file: {0}.", ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Behaves the same as the MemoryStream overload but for any stream type. A call with a
        /// MemoryStream argument binds to that more specific overload instead.
        /// </summary>
        public static string SaveImageToTempFile(Stream imageStream, int width, int height)
        {
            if (imageStream == null)
            {
                return null;
            }

            try
            {
                string tempPath = Path.GetTempFileName() + ".png";
                using (Image imgSrc = Image.FromStream(imageStream))
                {
                    if (imgSrc.Width == width && imgSrc.Height == height)
                    {
                        imgSrc.Save(tempPath, ImageFormat.Png);
                    }
                    else
                    {
                        using (Bitmap bmpDest = new Bitmap(width, height))
                        {
                            using (Graphics g = Graphics.FromImage(bmpDest))
                            {
                                g.DrawImage(imgSrc, 0, 0, width, height);
                            }
                            bmpDest.Save(tempPath, ImageFormat.Png);
                        }
                    }
                }

                return tempPath;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while create watermark temp file: {0}.", ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Writes to the caller's filePath rather than a temp file and returns that same path, or
        /// null on failure.
        /// </summary>
        public static string SaveImageToTempFile(Stream imageStream, int width, int height, string filePath)
        {
            if (imageStream == null)
            {
                return null;
            }

            try
            {
                using (Image imgSrc = Image.FromStream(imageStream))
                {
                    if (imgSrc.Width == width && imgSrc.Height == height)
                    {
                        imgSrc.Save(filePath, ImageFormat.Png);
                    }
                    else
                    {
                        using (Bitmap bmpDest = new Bitmap(width, height))
                        {
                            using (Graphics g = Graphics.FromImage(bmpDest))
                            {
                                g.DrawImage(imgSrc, 0, 0, width, height);
                            }
                            // Only the resized branch calls MakeTransparent. A source that already
                            // has the requested size is saved with its pixels as decoded.
                            bmpDest.MakeTransparent();
                            bmpDest.Save(filePath, ImageFormat.Png);
                        }
                    }
                }

                return filePath;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while create watermark temp file: {0}.", ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Saves the decoded image to filePath as a PNG at its original size. Failure is reported
        /// as an empty string, not null as in the SaveImageToTempFile overloads, so callers must
        /// test for empty.
        /// </summary>
        public static string SaveWaterMarkImage(Stream imageStream, string filePath)
        {
            if (imageStream == null)
            {
                return "";
            }

            try
            {
                using (Image imgSrc = Image.FromStream(imageStream))
                {
                    // Deleting the old file happens only after the stream decodes, so an
                    // undecodable stream leaves any existing file untouched.
                    if (File.Exists(filePath))
                    {
                        File.Delete(filePath);
                    }
                    imgSrc.Save(filePath, ImageFormat.Png);
                }

                return filePath;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while create watermark temp file: {0}.", ex.Message);
            }
            return "";
        }

        /// <summary>
        /// Fits image inside a width by height black PNG in the temp folder, keeping its aspect
        /// ratio. It then optionally stamps imageMark near the top and returns the path, or null on
        /// a null image or on failure.
        /// </summary>
        public static string SaveLetterboxedImageToTempFile(Image image, int width, int height,Image imageMark, Rectangle rectangle)
        {
            if (image == null)
            {
                return null;
            }

            try
            {
                string tempPath = Path.GetTempFileName() + ".png";
                // The using block disposes the caller's image when the method finishes, so the
                // caller must not use that image afterwards.
                using (Image imgSrc = image)
                {

                    using (Bitmap bmpDest = new Bitmap(width, height))
                    {
                        using (Graphics g = Graphics.FromImage(bmpDest))
                        {
                            // The black fill shows through as the bars on whichever sides the
                            // fitted image leaves uncovered.
                            g.FillRectangle(System.Drawing.Brushes.Black, new Rectangle(0, 0, width, height));
                          
                            // Compares horizontal and vertical scale factors. Equal factors mean
                            // the aspect ratios match exactly, and the image fills the canvas.
                            // This is an exact float comparison, so nearly equal ratios take one
                            // of the branches below with sub-pixel bars.
                            if ((float)width / (float)imgSrc.Width == (float)height / (float)imgSrc.Height)
                            {
                                g.DrawImage(imgSrc,0, 0, width, height);
                            }
                            else if ((float)width / (float)imgSrc.Width > (float)height / (float)imgSrc.Height)
                            {

                                // The target is relatively wider, so the image is fitted to full
                                // height and centered horizontally. The variable holds the drawn
                                // width. Example: 1280x1024 into 1920x1080 gives scales 1.5 and
                                // about 1.055, a drawn width of 1280*1080/1024 = 1350 and x =
                                // (1920-1350)/2 = 285.
                                float temheight = (float)imgSrc.Width * (float)height / (float)imgSrc.Height;
                                g.DrawImage(imgSrc, (width - temheight) / 2, 0, temheight, height);
                            }
                            else
                            {
                                // The target is relatively taller, so the image is fitted to full
                                // width and centered vertically. The variable holds the drawn
                                // height. Example: 1920x800 into 1280x720 gives a drawn height of
                                // 800*(1280/1920) ≈ 533.3 and y ≈ (720-533.3)/2 ≈ 93.3.
                                float temwidth = (float)imgSrc.Height * ((float)width / (float)imgSrc.Width);
                                g.DrawImage(imgSrc, 0, (height - temwidth) / 2, width, temwidth);
                      
                            }

                            if (imageMark != null)
                            {
                                // Only the size of rectangle is used; its position is ignored. The
                                // mark is centered horizontally with integer division and placed
                                // 30 pixels from the top.
                                g.DrawImage(imageMark, (width - rectangle.Width) / 2, 30, rectangle.Width, rectangle.Height);

                            }
                           

                        }
                        bmpDest.Save(tempPath, ImageFormat.Png);
                    }
                }

                return tempPath;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while create watermark temp file: {0}.", ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Builds a title card. The background image is fitted and centered, the title gets a white
        /// frame and the subtitle sits below it. Returns a new bitmap the caller must dispose, or
        /// null on failure.
        /// </summary>
        public static System.Drawing.Image CreatTitleAndCreditsImage(System.Drawing.Size screenSize, System.Drawing.Image image, string title, string subTitle, System.Drawing.Font fontTitle, System.Drawing.Font fontSubtitle, bool isSystemFont)
        {

            try
            {
                int borderHeight = 2 * 540;
                // The canvas height is fixed at 1080 and the width follows the screen's aspect
                // ratio. A 2560x1440 screen gives (int)(2560/1440*1080) = 1920.
                int borderWidth = (int)(screenSize.Width * 1.0 / screenSize.Height * borderHeight);
                double Width = 0;
                double Height = 0;
                var imageCanvas = new System.Drawing.Bitmap(borderWidth, borderHeight);
                using (var temg = System.Drawing.Graphics.FromImage(imageCanvas))
                {
                    temg.FillRectangle(System.Drawing.Brushes.Black, new System.Drawing.Rectangle(0, 0, borderWidth, borderHeight));
                    // Whichever side is relatively larger decides the fit. Example: a 1920x1200
                    // image on a 1920x1080 canvas gives 1.0 against about 1.11, so the else branch
                    // sets Height 1080 and Width 1920/1200*1080 = 1728.
                    if (image.Width * 1.0 / borderWidth > image.Height * 1.0 / borderHeight)
                    {
                        Width = borderWidth;
                        Height = image.Height * 1.0 / image.Width * borderWidth;
                    }
                    else
                    {

                        Height = borderHeight;
                        Width = image.Width * 1.0 / image.Height * borderHeight;

                    }
                    // The fitted dimension equals the canvas size, so its offset is 0. Math.Abs of
                    // half the difference centers the other dimension. In the example above, x is
                    // |1728-1920|/2 = 96.
                    temg.DrawImage(image, (float)Math.Abs((Width - borderWidth) * 1.0 / 2), (float)Math.Abs((Height - borderHeight) * 1.0 / 2), (float)Width, (float)Height);

                    var pen = new System.Drawing.Pen(System.Drawing.Color.FromArgb(255, 255, 255), 3);
                    temg.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit;
                    // The measured text size sets the frame size, so the frame grows with longer
                    // titles and larger fonts.
                    System.Drawing.Size titleSize = temg.MeasureString(title, fontTitle).ToSize();
                    string chineseMatch = @"[一-龻]";
                    System.Drawing.Rectangle recttitle;
                    if (isSystemFont)
                    {
                        // The frame is 74 pixels wider and 44 pixels taller than the measured
                        // title, centered horizontally, with its top at y = 405.
                        recttitle = new System.Drawing.Rectangle((borderWidth - titleSize.Width - 74) / 2, 405, titleSize.Width + 74, titleSize.Height + 44);
                        if (!string.IsNullOrEmpty(title))
                            temg.DrawRectangle(pen, recttitle);
                        // The title is drawn twice: first a half-transparent copy shifted 4 pixels
                        // right, then the opaque text at the frame position. The offset is undone
                        // between the two draws so the second draw lands inside the frame.
                        recttitle.Offset(4, 0);
                        temg.DrawString(title, fontTitle, new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(127, 255, 255, 255)), recttitle, Zenvitor.ScreenRecorderPro3.Drawing.StrFormat.BothCentered);
                        recttitle.Offset(-4, 0);
                        temg.DrawString(title, fontTitle, new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 255, 255)), recttitle, Zenvitor.ScreenRecorderPro3.Drawing.StrFormat.BothCentered);
                    }
                    else
                    {
                        // Non-system fonts are drawn at a point instead of inside the rectangle.
                        // Titles containing a character from the CJK range in the pattern start
                        // lower, at y 449 rather than 436, and both cases use a frame 54 pixels
                        // taller than the text.
                        if (!System.Text.RegularExpressions.Regex.IsMatch(title, chineseMatch))
                        {
                            recttitle = new System.Drawing.Rectangle((borderWidth - titleSize.Width - 74) / 2, 405, titleSize.Width + 74, titleSize.Height + 54);
                            // An empty title gets no frame. The frame rectangle is still built
                            // because the subtitle position depends on its height.
                            if (!string.IsNullOrEmpty(title))
                                temg.DrawRectangle(pen, recttitle);
                            System.Drawing.PointF rectTitleBlackBorderPointf = new System.Drawing.PointF((borderWidth - titleSize.Width) / 2 + 4, 436);
                            System.Drawing.PointF rectTitlePointf = new System.Drawing.PointF((borderWidth - titleSize.Width) / 2, 436);
                            temg.DrawString(title, fontTitle, new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(127, 255, 255, 255)), rectTitleBlackBorderPointf);
                            temg.DrawString(title, fontTitle, new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 255, 255)), rectTitlePointf);
                        }
                        else
                        {
                            recttitle = new System.Drawing.Rectangle((borderWidth - titleSize.Width - 74) / 2, 405, titleSize.Width + 74, titleSize.Height + 54);
                            if (!string.IsNullOrEmpty(title))
                                temg.DrawRectangle(pen, recttitle);
                            temg.DrawRectangle(pen, recttitle);
                            System.Drawing.PointF rectTitleBlackBorderPointf = new System.Drawing.PointF((borderWidth - titleSize.Width) / 2 + 4, 449);
                            System.Drawing.PointF rectTitlePointf = new System.Drawing.PointF((borderWidth - titleSize.Width) / 2, 449);
                            temg.DrawString(title, fontTitle, new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(127, 255, 255, 255)), rectTitleBlackBorderPointf);
                            temg.DrawString(title, fontTitle, new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 255, 255)), rectTitlePointf);
                        }
                    }
                    // The subtitle is centered horizontally and placed 440 + frame height from the
                    // top. Example: a 60-pixel-high title on the system-font path gives a frame
                    // height of 104, so the subtitle starts at y 544.
                    System.Drawing.Size subTitleSize = temg.MeasureString(subTitle, fontSubtitle).ToSize();
                    var subTitlePointf = new System.Drawing.PointF((borderWidth - subTitleSize.Width) / 2, 440 + recttitle.Height);
                    temg.DrawString(subTitle, fontSubtitle, new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(20, 83, 99)), subTitlePointf);

                }

                return imageCanvas;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while create head and tail image: {0}.", ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Returns a black bitmap of the given size with a fully transparent circle cut out, or
        /// null on failure. The circle's diameter equals the height.
        /// </summary>
        public static System.Drawing.Image CreatCameraMaskToTempFile(System.Drawing.Size size)
        {

            try
            {
                System.Drawing.Image image = new System.Drawing.Bitmap(size.Width, size.Height);
                using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(image))
                {
                    // Centers the circle on canvases wider than they are tall. Example: 640x480
                    // gives left = (640-480)/2 = 80 and a 480-pixel circle. Otherwise left is 0.
                    float left = size.Width - size.Height > 0 ? (size.Width - size.Height) / 2 : 0;
                    g.FillRectangle(System.Drawing.Brushes.Black, new Rectangle(0, 0, size.Width, size.Height));
                    // SourceCopy makes the ellipse overwrite the black pixels with transparent
                    // ones. With the default blending, a transparent brush would leave the black
                    // unchanged.
                    g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy;
                    g.FillEllipse(System.Drawing.Brushes.Transparent, left, 0, size.Height, size.Height);
                }

                return image;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while create watermark png: {0}.", ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Draws image2 onto image1 in place and returns the same image1 instance. The caller's
        /// image1 is therefore modified even though a value is returned. Returns null on failure.
        /// </summary>
        public static System.Drawing.Image SuperpositionWaterMask(System.Drawing.Image image1, System.Drawing.Image image2, System.Drawing.Rectangle rectangle)
        {

            try
            {
                using (Graphics g = Graphics.FromImage(image1))
                {
                    // The whole of image2 is the source rectangle, scaled to fill rectangle's
                    // position and size on image1.
                    g.DrawImage(image2, rectangle, 0, 0, image2.Width, image2.Height, GraphicsUnit.Pixel);
                }

                return image1;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while superpos watermark png: {0}.", ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Encodes rtb in the format picked from filePath's extension. Returns false for missing
        /// arguments or a failed write, which is also logged.
        /// </summary>
        public static bool SaveToFile(RenderTargetBitmap rtb, string filePath)
        {
            if (rtb == null || string.IsNullOrEmpty(filePath))
            {
                return false;
            }

            try
            {
                // The file extension picks the encoder, so a path ending in .png is written as PNG
                // even though rtb is the same.
                BitmapEncoder encoder = GetImageEncorder(filePath);
                encoder.Frames.Add(BitmapFrame.Create(rtb));
                using (Stream s = File.OpenWrite(filePath))
                {
                    encoder.Save(s);
                    s.Flush();
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while saving file: {0}, {1}.", filePath, ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Picks a WPF encoder from the extension, ignoring case. Only bmp, png, gif and tiff are
        /// mapped. Every other extension, including jpg, tif and none, gets a JPEG encoder.
        /// </summary>
        public static BitmapEncoder GetImageEncorder(string filePath)
        {
            string extension = Path.GetExtension(filePath).ToLower().TrimStart('.');
            switch (extension)
            {
                case "bmp":
                    return new BmpBitmapEncoder();
                case "png":
                    return new PngBitmapEncoder();
                case "gif":
                    return new GifBitmapEncoder();
                case "tiff":
                    return new TiffBitmapEncoder();
                default:
                    return new JpegBitmapEncoder();
            }
        }

        public static int GetOrientation(Stream imageFileStream)
        {
            if (imageFileStream == null)
            {
                return 0;
            }

            try
            {
                object v = null;
                // DelayCreation reads the header and metadata without decoding the pixels, which
                // is enough to query the tag.
                BitmapFrame bf = BitmapFrame.Create(imageFileStream, BitmapCreateOptions.DelayCreation, BitmapCacheOption.None);
                var md = bf.Metadata as BitmapMetadata;
                // Formats without metadata give a null md. Comparing the nullable result with true
                // treats that case as "no tag".
                if (md?.ContainsQuery("System.Photo.Orientation") == true)
                {
                    v = md.GetQuery("System.Photo.Orientation");
                }

                if (v != null)
                {
                    // Maps the standard photo orientation codes to clockwise rotation in degrees:
                    // 6 is 90, 3 is 180 and 8 is 270. Code 1 and the mirrored codes return 0. A
                    // tag stored as a type other than ushort fails the unboxing cast and is logged
                    // as a warning.
                    switch ((ushort)v)
                    {
                        case 6:
                            return 90;
                        case 3:
                            return 180;
                        case 8:
                            return 270;
                        default:
                            return 0;
                    }
                }
            }
            catch (Exception ex)
            {
                log.WarnFormat("Error while query: {0}.", ex.Message);
            }

            return 0;
        }

        /// <summary>
        /// Returns a new BitmapImage rotated clockwise by orientation degrees. Null, 0 and values
        /// that are not multiples of 90 return the input object itself.
        /// </summary>
        public static System.Windows.Media.Imaging.BitmapImage TransformImage(System.Windows.Media.Imaging.BitmapImage imgsrc, int orientation)
        {
            if (imgsrc == null || orientation == 0 || orientation % 90 != 0)
            {
                return imgsrc;
            }

            //If we should rotate 90 or 270 degrees, we can just swap the height and width
            System.Windows.Media.DrawingVisual dv = new System.Windows.Media.DrawingVisual();
            using (System.Windows.Media.DrawingContext dc = dv.RenderOpen())
            {
                dc.DrawImage(imgsrc, new Rect(0, 0, imgsrc.PixelWidth, imgsrc.PixelHeight));
                dc.Close();
            }

            // Rotation is about the centre in pixels, matching the target size below. For a 90 or
            // 270 turn of a non-square image the result is moved back into the swapped frame.
            var shift = orientation % 180 == 0 ? 0.0 : (imgsrc.PixelHeight - imgsrc.PixelWidth) / 2.0;
            var group = new System.Windows.Media.TransformGroup();
            // Example for 400x300 at 90: rotation is about (200,150) and shift = (300-400)/2 =
            // -50. The rotated corner (0,0) lands at (350,-50) and the translate moves it to
            // (300,0). Corner (400,300) ends at (0,400), so the image fills the 300x400 target.
            // For 270 the same shift is used.
            group.Children.Add(new System.Windows.Media.RotateTransform(orientation, imgsrc.PixelWidth / 2.0, imgsrc.PixelHeight / 2.0));
            group.Children.Add(new System.Windows.Media.TranslateTransform(shift, -shift));
            dv.Transform = group;
            // Quarter turns swap the output dimensions, and half turns keep them.
            var w = orientation % 180 == 0 ? imgsrc.PixelWidth : imgsrc.PixelHeight;
            var h = orientation % 180 == 0 ? imgsrc.PixelHeight : imgsrc.PixelWidth;

            // At 96 DPI one device-independent unit equals one pixel, so the pixel-sized drawing
            // rectangle and the rotation center line up with the bitmap.
            RenderTargetBitmap bmp = new RenderTargetBitmap(w, h, 96, 96, PixelFormats.Pbgra32);
            bmp.Render(dv);

            System.Windows.Media.Imaging.PngBitmapEncoder pngEncoder = new System.Windows.Media.Imaging.PngBitmapEncoder();
            pngEncoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bmp));
            // The stream is left open because it stays the StreamSource of the returned
            // BitmapImage.
            MemoryStream ms = new MemoryStream();
            pngEncoder.Save(ms);
            ms.Position = 0;
            System.Windows.Media.Imaging.BitmapImage bitmapimg = new System.Windows.Media.Imaging.BitmapImage();
            bitmapimg.BeginInit();
            bitmapimg.StreamSource = ms;
            bitmapimg.EndInit();
            return bitmapimg;           
        }

        /// <summary>
        /// Returns a new PNG stream at position 0 holding the rotated image and disposes streamsrc.
        /// Null, 0 and values that are not multiples of 90 return streamsrc itself undisposed, so
        /// the caller must handle both outcomes.
        /// </summary>
        public static Stream TransformImage(Stream streamsrc, int orientation)
        {
            if (streamsrc == null || orientation == 0 || orientation % 90 != 0)
            {
                return streamsrc;
            }
            //If we should rotate 90 or 270 degrees, we can just swap the height and width

            System.Windows.Media.Imaging.BitmapImage imgsrc = new System.Windows.Media.Imaging.BitmapImage();
            imgsrc.BeginInit();
            imgsrc.StreamSource = streamsrc;
            imgsrc.EndInit();

            System.Windows.Media.DrawingVisual dv = new System.Windows.Media.DrawingVisual();
            using (System.Windows.Media.DrawingContext dc = dv.RenderOpen())
            {
                // The rotation center uses integer division, so odd pixel sizes round the center
                // down by half a pixel.
                dc.PushTransform(new System.Windows.Media.RotateTransform(orientation, imgsrc.PixelWidth / 2, imgsrc.PixelHeight / 2));
                if (orientation == 90)
                {
                    // The translation is pushed after the rotation, so it applies to the image
                    // before rotating. Example for 400x300: shift 50 places the image at
                    // (50,50)-(450,350). Rotating 90 about (200,150) maps that to x 0..300 and y
                    // 0..400, filling the swapped 300x400 target.
                    var shift = (imgsrc.PixelWidth - imgsrc.PixelHeight) / 2;
                    dc.PushTransform(new System.Windows.Media.TranslateTransform(shift, shift));
                }
                else if (orientation == 270)
                {
                    // The mirror of the 90 case. For 400x300 the shift is -50, and after rotating
                    // 270 the corners again land at (0,400) and (300,0).
                    var shift = (-imgsrc.PixelWidth + imgsrc.PixelHeight) / 2;
                    dc.PushTransform(new System.Windows.Media.TranslateTransform(shift, shift));
                }                
                dc.DrawImage(imgsrc, new Rect(0, 0, imgsrc.PixelWidth, imgsrc.PixelHeight));
                dc.Close();
            }
            var  w = orientation % 180 == 0 ? imgsrc.PixelWidth : imgsrc.PixelHeight;
            var h = orientation % 180 == 0 ? imgsrc.PixelHeight : imgsrc.PixelWidth;
                        
            RenderTargetBitmap bmp = new RenderTargetBitmap(w, h, 96, 96, PixelFormats.Pbgra32);
            bmp.Render(dv);

            System.Windows.Media.Imaging.PngBitmapEncoder pngEncoder = new System.Windows.Media.Imaging.PngBitmapEncoder();
            pngEncoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bmp));
            MemoryStream ms = new MemoryStream();
            pngEncoder.Save(ms);
            ms.Position = 0;

            // Rendering into bmp is finished at this point, so the source stream is no longer
            // needed.
            streamsrc.Dispose();
            streamsrc = null;

            return ms;
        }

        /// <summary>
        /// Returns null when the file is missing or cannot be read, with the error logged as a
        /// warning.
        /// </summary>
        public static System.Windows.Media.Imaging.BitmapImage GetBitmapImage(string path)
        {
            if (File.Exists(path))
            {
                try
                {
                    System.Windows.Media.Imaging.BitmapImage bitmap = new System.Windows.Media.Imaging.BitmapImage();
                    // FileShare.ReadWrite lets the file be read while another handle has it open
                    // for writing.
                    using (Stream s = File.Open(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        // Copying into memory lets the file handle close at the end of the using
                        // block while the BitmapImage keeps its own data.
                        MemoryStream ms = new MemoryStream();
                        s.CopyTo(ms);
                        ms.Position = 0;
                        bitmap.BeginInit();
                        bitmap.StreamSource = ms;
                        bitmap.EndInit();
                    }

                    return bitmap;
                }
                catch (Exception ex)
                {
                    log.WarnFormat("Error while reading video first image: {0}, {1}.", path, ex.Message);
                }
            }
            return null;
        }

        /// <summary>
        /// Loads the image at path and returns a new scaled bitmap the caller owns. Exceptions are
        /// not caught here.
        /// </summary>
        public static System.Drawing.Bitmap GetThumbnail(string path, int width, int height)
        {
            System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(path);
            // A zero dimension is derived from the other to keep the aspect ratio, using integer
            // math. Example: a 1920x1080 image with width 0 and height 90 gives width =
            // 90*1920/1080 = 160. When both are nonzero the image is stretched to fit.
            if (width == 0)
            {
                width = height * bmp.Width / bmp.Height;
            }

            if (height == 0)
            {
                height = width * bmp.Height / bmp.Width;
            }

            System.Drawing.Image imgsrc = bmp;

            System.Drawing.Bitmap bitmap = new System.Drawing.Bitmap(width, height);
            //重新定义画布
            System.Drawing.Graphics gg = System.Drawing.Graphics.FromImage(bitmap);
            gg.Clear(System.Drawing.Color.Transparent);
            gg.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
            gg.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
            gg.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
            //把原有图片画到画布上
            gg.DrawImage(imgsrc, new System.Drawing.Rectangle(0, 0, width, height + 1), 0, 0, imgsrc.Width, imgsrc.Height, System.Drawing.GraphicsUnit.Pixel);
            gg.Dispose();
            imgsrc.Dispose();
            bmp.Dispose();
            return bitmap;
        }

        /// <summary>
        /// The shared logger used by every catch block above.
        /// </summary>
        private static ILog log = LogManager.GetLogger(typeof(ImageHelper));
    }
}
