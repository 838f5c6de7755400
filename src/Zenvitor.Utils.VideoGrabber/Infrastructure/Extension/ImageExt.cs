/*
 * Image helpers for System.Drawing that return new objects and never change their input: they
 * encode to a stream or bytes, change alpha, scale with a layout mode, crop, rotate or flip, gray,
 * invert, mask rounded corners and join two images vertically. Most pixel operations follow one
 * pattern. They create a target Bitmap of the needed size and pick its pixel format through
 * IndexedPixelFormats. They then draw the source onto it with a Graphics object set to
 * PixelOffsetMode.Half, sometimes through a ColorMatrix, and return it. A null image, and for some
 * methods an invalid size, yields null instead of an exception. Each returned image is a new
 * object that the caller owns and must dispose.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Zenvitor.CustomTypes;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoGrabber.Infrastructure.Extension
{
    public static class ImageExt
    {
        #region Private Field

        /// <summary>
        /// A source whose format is in this list gets a Format32bppArgb target instead of its own
        /// format, because Graphics.FromImage cannot draw on an indexed bitmap. A source in any
        /// other format gets a target in that same format.
        /// </summary>
        private static readonly PixelFormat[] IndexedPixelFormats =
        {
            PixelFormat.Undefined, PixelFormat.Undefined, PixelFormat.Format16bppArgb1555,
            PixelFormat.Format1bppIndexed, PixelFormat.Format4bppIndexed, PixelFormat.Format8bppIndexed
        };

        #endregion

        #region Public Properties

        /// <summary>
        /// Holds the format GUIDs of every encoder GDI+ has installed, queried anew on each access.
        /// ToMemoryStream uses it to decide whether an image's own RawFormat can be saved as is.
        /// </summary>
        public static Guid[] EncoderGuids
        {
            get { return ImageCodecInfo.GetImageEncoders().Select(info => info.FormatID).ToArray(); }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// 图像到内存流
        /// </summary>
        /// <param name="image">图像</param>
        /// <returns>System.IO.MemoryStream</returns>
        public static MemoryStream ToMemoryStream(this Image image)
        {
            if (image == null)
            {
                return null;
            }

            var ms = new MemoryStream();
            // Saves in the image's own format when an encoder for it exists, else as BMP. A bitmap
            // built in memory, for example, reports MemoryBmp, which has no encoder and so falls
            // back to BMP.
            image.Save(ms, EncoderGuids.Contains(image.RawFormat.Guid) ? image.RawFormat : ImageFormat.Bmp);
            // The stream is left positioned at its end, so a reader must set Position to 0 first.
            // The caller owns the stream and must dispose it.
            return ms;
        }

        /// <summary>
        /// 图像到字节数组
        /// </summary>
        /// <param name="image">图像</param>
        /// <returns>System.Byte[]</returns>
        public static byte[] ToBytes(this Image image)
        {
            // A null image gives a null stream, and using accepts null, so the method returns null
            // instead of throwing. ToArray copies the whole buffer whatever the stream position
            // is.
            using (var ms = image.ToMemoryStream())
                return ms != null ? ms.ToArray() : null;
        }

        /// <summary>
        /// 图标到字节数组
        /// </summary>
        /// <param name="icon">图标</param>
        /// <returns>System.Byte[]</returns>
        public static byte[] ToBytes(this Icon icon)
        {
            if (icon == null)
            {
                return null;
            }

            using (var ms = new MemoryStream())
            {
                // Icon.Save writes icon file data, so these bytes are in icon form rather than in
                // an image encoder's format.
                icon.Save(ms);
                return ms.ToArray();
            }
        }

        /// <summary>
        /// 改变图像透明度
        /// </summary>
        /// <param name="image">图像</param>
        /// <param name="alpha">Alpha值</param>
        /// <returns>System.Drawing.Image</returns>
        public static Image AlphaImage(this Image image, byte alpha)
        {
            if (image == null)
            {
                return null;
            }

            // The target is always 32bpp ARGB, so the alpha change also shows on a source without alpha.
            var bitmap = new Bitmap(image.Width, image.Height,
                PixelFormat.Format32bppArgb);
            using (var graphics = Graphics.FromImage(bitmap))
            {
                // Half offsets place pixel centres on half coordinates, so a same-size draw maps
                // each source pixel onto one target pixel without a half-pixel shift.
                graphics.PixelOffsetMode = PixelOffsetMode.Half;

                // Only the alpha scale in row 4 differs from identity. For example, alpha 128
                // multiplies every pixel's alpha by 128/255, about 0.502, so an opaque pixel ends
                // near 50 percent.
                var colorMatrix = new[]
                {
                    new float[] { 1, 0, 0, 0, 0 },
                    new float[] { 0, 1, 0, 0, 0 },
                    new float[] { 0, 0, 1, 0, 0 },
                    new float[] { 0, 0, 0, MathExt.Clamp<byte>(alpha, 0, 255) / 255.0f, 0 },
                    new float[] { 0, 0, 0, 0, 1 }
                };
                using (var imageAttributes = new ImageAttributes())
                {
                    imageAttributes.SetColorMatrix(new ColorMatrix(colorMatrix), ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
                    // Draws at the same size through the matrix, so colours pass through and only
                    // alpha is scaled.
                    graphics.DrawImage(image, new Rectangle(Point.Empty, bitmap.Size), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, imageAttributes);
                }
            }
            return bitmap;
        }

        /// <summary>
        /// <para>缩放图像</para>
        /// </summary>
        /// <param name="image">图像</param>
        /// <param name="size">输出大小</param>
        /// <param name="sizeMode">图像布局方式</param>
        /// <param name="interpolationMode">内插值模式</param>
        /// <returns>System.Drawing.Image</returns>
        public static Image ScaleImage(this Image image, Size size, ImageLayout sizeMode = ImageLayout.Zoom, InterpolationMode interpolationMode = InterpolationMode.HighQualityBicubic)
        {
            if (image == null)
            {
                return null;
            }

            var srcSize = image.Size;
            // An equal size skips all layout work and returns a clone, whatever sizeMode is.
            if (size == srcSize)
            {
                return image.Clone() as Image;
            }

            RectangleF srcRect, destRect;
            switch (sizeMode)
            {
                // None keeps the top-left corners aligned at native scale and crops whatever does
                // not fit. Any part of the target the source does not cover stays empty.
                case ImageLayout.None:
                    srcRect = new RectangleF(0, 0, Math.Min(srcSize.Width, size.Width), Math.Min(srcSize.Height, size.Height));
                    destRect = new RectangleF(0, 0, Math.Min(srcSize.Width, size.Width), Math.Min(srcSize.Height, size.Height));
                    break;
                // Center crops the middle of a larger source and centres a smaller one. For a
                // 200×100 source into 100×100, srcRect is (50, 0, 100, 100) at dest (0, 0). For a
                // 50×50 source into 100×100, srcRect is (0, 0, 50, 50) drawn at (25, 25).
                case ImageLayout.Center:
                    srcRect = new RectangleF(
                        srcSize.Width > size.Width ? (srcSize.Width - size.Width) * 1.0f / 2 : 0,
                        srcSize.Height > size.Height ? (srcSize.Height - size.Height) * 1.0f / 2 : 0,
                        Math.Min(srcSize.Width, size.Width), Math.Min(srcSize.Height, size.Height));
                    destRect = new RectangleF(
                        srcSize.Width < size.Width ? (size.Width - srcSize.Width) * 1.0f / 2 : 0,
                        srcSize.Height < size.Height ? (size.Height - srcSize.Height) * 1.0f / 2 : 0,
                        Math.Min(srcSize.Width, size.Width), Math.Min(srcSize.Height, size.Height));
                    break;
                // Stretch maps the whole source onto the whole target, so the aspect ratio can
                // change.
                case ImageLayout.Stretch:
                    srcRect = new Rectangle(Point.Empty, srcSize);
                    destRect = new Rectangle(Point.Empty, size);
                    break;
                // Zoom fits the whole source inside the target at the smaller ratio and centres it
                // on the other axis. For a 200×100 source into 100×100, widthRatio is 0.5 and
                // heightRatio is 1, so destRect is (0, 25, 100, 50) with bands of 25 above and
                // below.
                case ImageLayout.Zoom:
                    srcRect = new Rectangle(Point.Empty, srcSize);
                    var widthRatio = size.Width * 1.0f / srcSize.Width;
                    var heightRatio = size.Height * 1.0f / srcSize.Height;
                    destRect = new RectangleF(
                        widthRatio < heightRatio ? 0 : (size.Width - srcSize.Width * heightRatio) / 2,
                        widthRatio < heightRatio ? (size.Height - srcSize.Height * widthRatio) / 2 : 0,
                        widthRatio < heightRatio ? size.Width : srcSize.Width * heightRatio,
                        widthRatio < heightRatio ? srcSize.Height * widthRatio : size.Height);
                    break;
                // ImageLayout.Tile and any value outside the four handled cases end here and
                // throw.
                default:
                    throw new NotSupportedException("ScaleImage");
            }

            // The target takes the requested size. Its pixel format follows the
            // IndexedPixelFormats rule.
            var bitmap = new Bitmap(size.Width, size.Height,
                IndexedPixelFormats.Contains(image.PixelFormat) ? PixelFormat.Format32bppArgb : image.PixelFormat);
            using (var g = Graphics.FromImage(bitmap))
            {
                g.InterpolationMode = interpolationMode;
                g.PixelOffsetMode = PixelOffsetMode.Half;
                // Draws the chosen source rectangle into the destination rectangle. With None and
                // Center both rectangles have the same size, so those modes copy pixels without
                // resampling, and interpolationMode only matters for Stretch and Zoom.
                g.DrawImage(image, destRect, srcRect, GraphicsUnit.Pixel);
            }
            return bitmap;
        }

        /// <summary>
        /// 图像裁剪
        /// </summary>
        /// <param name="image">图像</param>
        /// <param name="rect">剪切矩形框</param>
        /// <returns>System.Drawing.Image</returns>
        public static Image ClipImage(this Image image, Rectangle rect)
        {
            if (image == null)
            {
                return null;
            }

            // A rectangle at the origin covering the whole image returns a clone instead of
            // drawing.
            if (rect.Location.IsEmpty && rect.Size == image.Size)
            {
                return image.Clone() as Image;
            }

            // The target takes the rectangle's size, so a zero or negative width or height makes
            // the Bitmap constructor throw ArgumentException.
            var bitmap = new Bitmap(rect.Width, rect.Height,
                IndexedPixelFormats.Contains(image.PixelFormat) ? PixelFormat.Format32bppArgb : image.PixelFormat);
            using (var graphics = Graphics.FromImage(bitmap))
            {
                graphics.PixelOffsetMode = PixelOffsetMode.Half;
                // Copies rect at 1:1 scale into the target's origin. Any part of rect that lies
                // outside the source stays empty in the target.
                graphics.DrawImage(image, new Rectangle(Point.Empty, bitmap.Size), rect, GraphicsUnit.Pixel);
            }
            return bitmap;
        }

        /// <summary>
        /// 图像旋转翻转
        /// </summary>
        /// <param name="image">图像</param>
        /// <param name="rotateFlip">RotateFlipType</param>
        /// <returns>System.Drawing.Image</returns>
        public static Image RotateFlipImage(this Image image, RotateFlipType rotateFlip)
        {
            if (image == null)
            {
                return null;
            }

            // Works on a clone, so the source is never changed. RotateNoneFlipNone returns the
            // clone untouched.
            var img = image.Clone() as Image;
            if (img != null && RotateFlipType.RotateNoneFlipNone != rotateFlip)
            {
                img.RotateFlip(rotateFlip);
            }
            return img;
        }

        /// <summary>
        /// 图像灰度化
        /// </summary>
        /// <param name="image">图像</param>
        /// <returns>System.Drawing.Image</returns>
        public static Image GrayImage(this Image image)
        {
            if (image == null)
            {
                return null;
            }

            var bitmap = new Bitmap(image.Width, image.Height,
                IndexedPixelFormats.Contains(image.PixelFormat) ? PixelFormat.Format32bppArgb : image.PixelFormat);
            using (var graphics = Graphics.FromImage(bitmap))
            {
                graphics.PixelOffsetMode = PixelOffsetMode.Half;

                // GDI+ multiplies each colour as a row vector by this matrix, so every output
                // channel becomes 0.3R + 0.59G + 0.11B while alpha is kept. Pure red (255, 0, 0)
                // becomes about (76, 76, 76).
                var colorMatrix = new[]
                {
                    new float[] { 0.3f, 0.3f, 0.3f, 0, 0 },
                    new float[] { 0.59f, 0.59f, 0.59f, 0, 0 },
                    new float[] { 0.11f, 0.11f, 0.11f, 0, 0 },
                    new float[] { 0, 0, 0, 1, 0 },
                    new float[] { 0, 0, 0, 0, 1 }
                };
                using (var imageAttributes = new ImageAttributes())
                {
                    imageAttributes.SetColorMatrix(new ColorMatrix(colorMatrix), ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
                    graphics.DrawImage(image, new Rectangle(Point.Empty, bitmap.Size), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, imageAttributes);
                }
            }
            return bitmap;
        }

        /// <summary>
        /// 图像反向加深
        /// </summary>
        /// <param name="image">图像</param>
        /// <returns>System.Drawing.Image</returns>
        public static Image InverseImage(this Image image)
        {
            if (image == null)
            {
                return null;
            }

            var bitmap = new Bitmap(image.Width, image.Height,
                IndexedPixelFormats.Contains(image.PixelFormat) ? PixelFormat.Format32bppArgb : image.PixelFormat);
            using (var graphics = Graphics.FromImage(bitmap))
            {
                graphics.PixelOffsetMode = PixelOffsetMode.Half;

                // The -1 diagonal negates each colour and the last row adds 1, so every channel
                // becomes 1 minus itself: 51 of 255 (0.2) becomes 204 (0.8). That row also adds 1
                // to alpha, which clamps at 1, so every output pixel is opaque.
                var colorMatrix = new[]
                {
                    new float[] { -1, 0, 0, 0, 0 },
                    new float[] { 0, -1, 0, 0, 0 },
                    new float[] { 0, 0, -1, 0, 0 },
                    new float[] { 0, 0, 0, 1, 0 },
                    new float[] { 1, 1, 1, 1, 1 }
                };
                using (var imageAttributes = new ImageAttributes())
                {
                    imageAttributes.SetColorMatrix(new ColorMatrix(colorMatrix), ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
                    graphics.DrawImage(image, new Rectangle(Point.Empty, bitmap.Size), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, imageAttributes);
                }
            }
            return bitmap;
        }

        /// <summary>
        /// 根据四角弧度裁剪
        /// </summary>
        /// <param name="image"></param>
        /// <param name="size"></param>
        /// <param name="cornerRadius"></param>
        /// <param name="scaleX"></param>
        /// <param name="scaleY"></param>
        /// <returns></returns>
        public static Image CornerRadiusBorderImage(this Image image, Size size, ArcRadiusF cornerRadius, float scaleX = 1F, float scaleY = 1F)
        {
            // Passes Color.Empty, which makes the main overload skip its colour overlay.
            return CornerRadiusBorderImage(image, size, cornerRadius, Color.Empty, scaleX, scaleY);
        }

        /// <summary>
        /// 根据四角弧度裁剪
        /// </summary>
        /// <param name="image"></param>
        /// <param name="size"></param>
        /// <param name="cornerRadius"></param>
        /// <param name="maskColor"></param>
        /// <param name="scaleX"></param>
        /// <param name="scaleY"></param>
        /// <returns></returns>
        public static Image CornerRadiusBorderImage(this Image image, Size size, ArcRadiusF cornerRadius, Color maskColor, float scaleX = 1F, float scaleY = 1F)
        {
            // A null image or a non-positive width or height returns null before any bitmap is
            // created.
            if (image == null || size.Width <= 0 || size.Height <= 0)
            {
                return null;
            }

            // The source is first stretched to the full output size in 32bpp ARGB. This is the
            // bitmap that gets returned; later steps only replace its alpha and may paint over it.
            var img = new Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb);
            using (var g1 = Graphics.FromImage(img))
            {
                g1.InterpolationMode = InterpolationMode.HighQualityBicubic;
                g1.PixelOffsetMode = PixelOffsetMode.Half;
                g1.DrawImage(image, new Rectangle(Point.Empty, img.Size));
            }

            // Sets both the thickness of the edge strips and the inset of the inner rounded path.
            // It is derived from scaleX alone.
            var diameter = 2 * scaleX;
            using (var bitmap = new Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb))
            {
                using (var g2 = Graphics.FromImage(bitmap))
                {
                    g2.SmoothingMode = SmoothingMode.AntiAlias;
                    g2.PixelOffsetMode = PixelOffsetMode.Half;

                    var rect = new RectangleF(Point.Empty, size);
                    var roundRect = rect;
                    // Inflating by a negative amount shrinks the rectangle by diameter on every
                    // side. For a 100×60 output with scaleX 1, the inner rectangle is (2, 2, 96,
                    // 56).
                    roundRect.Inflate(-diameter, -diameter);

                    // The region joins the inner rounded path with four edge strips, each pulled
                    // in at both ends by twice the neighbouring corner radius times scaleX. For a
                    // width of 100 with LeftTop 5, RightTop 5 and scaleX 1, the top strip spans x
                    // 10 to 90 and is 2 high.
                    using (var clip = GraphicsExt.CreateRoundPath(roundRect, cornerRadius, scaleX, scaleY))
                    using (var region = new Region(clip))
                    {
                        //Top
                        region.Union(new RectangleF(
                            rect.Left + cornerRadius.LeftTop * scaleX * 2,
                            rect.Top,
                            rect.Width - (cornerRadius.LeftTop + cornerRadius.RightTop) * scaleX * 2,
                            diameter));
                        //Bottom
                        region.Union(new RectangleF(
                            rect.Left + cornerRadius.LeftBottom * scaleX * 2,
                            rect.Bottom - diameter,
                            rect.Width - (cornerRadius.LeftBottom + cornerRadius.RightBottom) * scaleX * 2,
                            diameter));
                        //Left
                        region.Union(new RectangleF(
                            rect.Left,
                            rect.Top + cornerRadius.LeftTop * scaleX * 2,
                            diameter,
                            rect.Height - (cornerRadius.LeftTop + cornerRadius.LeftBottom) * scaleX * 2));
                        //Right
                        region.Union(new RectangleF(
                            rect.Right - diameter,
                            rect.Top + cornerRadius.RightTop * scaleX * 2,
                            diameter,
                            rect.Height - (cornerRadius.RightTop + cornerRadius.RightBottom) * scaleX * 2));

                        // After this exclusion, only space outside the inner path and outside the
                        // four strips is open to drawing. The white fill below therefore reaches
                        // only that area of the mask.
                        g2.ExcludeClip(region);

                        using (var brush = new SolidBrush(Color.White))
                        {
                            g2.DrawRoundRectangle(new RoundRectangleArgs { Rectangle = rect, CornerRadius = cornerRadius, DrawBackground = true, BackgroundBrush = brush, ScaleX = scaleX, ScaleY = scaleY });
                            g2.ResetClip();
                        }
                    }
                }

                // Both bitmaps are 32bpp ARGB and the same size, so their strides match and one
                // byte offset addresses the same pixel in each. The finally blocks unlock both
                // bitmaps in reverse order even if the copy throws.
                var imageData = img.LockBits(new Rectangle(Point.Empty, img.Size), ImageLockMode.ReadWrite, img.PixelFormat);
                try
                {
                    var maskData = bitmap.LockBits(new Rectangle(Point.Empty, bitmap.Size), ImageLockMode.ReadOnly, img.PixelFormat);
                    try
                    {
                        unsafe
                        {
                            // checked turns an overflowing byte count into OverflowException.
                            // Pixels are stored as B, G, R, A bytes, so starting at 3 and stepping
                            // by 4 visits only alpha bytes. Each result pixel keeps its colour and
                            // takes its alpha from the mask.
                            var length = checked(imageData.Stride * img.Height);
                            var maskPoint = (byte*)maskData.Scan0.ToPointer();
                            var imagePoint = (byte*)imageData.Scan0.ToPointer();
                            for (var i = 3; i < length; i += 4)
                            {
                                imagePoint[i] = maskPoint[i];
                            }
                        }
                    }
                    finally
                    {
                        bitmap.UnlockBits(maskData);
                    }
                }
                finally
                {
                    img.UnlockBits(imageData);
                }
            }

            // Any colour other than Color.Empty is painted as a filled rounded rectangle over the
            // whole result, on top of the masked pixels.
            if (maskColor != Color.Empty)
            {
                using (var imgMaskBrush = new SolidBrush(maskColor))
                using (var imgMaskGrap = Graphics.FromImage(img))
                {
                    imgMaskGrap.SmoothingMode = SmoothingMode.AntiAlias;
                    imgMaskGrap.PixelOffsetMode = PixelOffsetMode.Half;

                    imgMaskGrap.DrawRoundRectangle(new RoundRectangleArgs
                    {
                        Rectangle = new Rectangle(Point.Empty, img.Size),
                        CornerRadius = cornerRadius,
                        DrawBackground = true,
                        BackgroundBrush = imgMaskBrush,
                        ScaleX = scaleX,
                        ScaleY = scaleY
                    });
                }
            }

            return img;
        }

        /// <summary>
        /// 图像上下拼接
        /// </summary>
        /// <param name="imageUp">图像上部分</param>
        /// <param name="imageDown">图像下部分</param>
        /// <param name="heightDown">下部分高度</param>
        /// <returns>System.Drawing.Image</returns>
        public static Image CombineImageUpDown(this Image imageUp, Image imageDown, int heightDown)
        {
            // Null input or a non-positive heightDown returns null.
            if (imageUp == null || imageDown == null || heightDown <= 0)
            {
                return null;
            }

            // The width comes from imageUp alone. checked makes an overflowing total height throw
            // OverflowException instead of wrapping.
            var bitmap = new Bitmap(imageUp.Width, checked(imageUp.Height + heightDown),
                IndexedPixelFormats.Contains(imageUp.PixelFormat) ? PixelFormat.Format32bppArgb : imageUp.PixelFormat);
            using (var graphics = Graphics.FromImage(bitmap))
            {
                graphics.PixelOffsetMode = PixelOffsetMode.Half;
                graphics.DrawImageUnscaled(imageUp, 0, 0);
                // The source rectangle is only one pixel wide: the leftmost column of imageDown,
                // heightDown rows tall, stretched across the whole width. With heightDown 20 on a
                // 300-wide top image, that 1×20 strip becomes a 300×20 band under it.
                graphics.DrawImage(imageDown, new Rectangle(0, imageUp.Height, bitmap.Width, heightDown), new Rectangle(0, 0, 1, heightDown), GraphicsUnit.Pixel);
            }
            return bitmap;
        }

        #endregion
    }
}
