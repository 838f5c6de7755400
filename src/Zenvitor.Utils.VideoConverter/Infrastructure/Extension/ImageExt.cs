/*
 * Extension methods on System.Drawing images and icons that turn them into bytes or streams and
 * that build new transformed bitmaps: alpha change, scaling, clipping, rotate or flip, grayscale,
 * inversion, a rounded-corner alpha mask, and stacking two images vertically. Each method returns
 * null when the input image is null. The transforms allocate a new Bitmap and draw the source into
 * it through a Graphics, some with an ImageAttributes colour matrix. Where the source pixel format
 * is in IndexedPixelFormats, the target bitmap uses 32bpp ARGB instead. Inputs are never disposed
 * here, and each returned image is a new object the caller must dispose.
 */
#region Usings

using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Zenvitor.CustomTypes;

#endregion

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    /// <summary>
    /// 图片<see cref="Image"/>对象的扩展函数
    /// </summary>
    public static class ImageExt
    {
        #region 常量

        /// <summary>
        /// 索引点像素格式
        /// </summary>
        private static readonly PixelFormat[] IndexedPixelFormats =
            {
                PixelFormat.Undefined,
                PixelFormat.DontCare,
                PixelFormat.Format16bppArgb1555,
                PixelFormat.Format1bppIndexed,
                PixelFormat.Format4bppIndexed,
                PixelFormat.Format8bppIndexed
            };

        #endregion


        #region 属性

        /// <summary>
        /// GUID集合
        /// </summary>
        public static Guid[] EncoderGuids
        {
            // Queries the installed GDI+ encoders and builds a new array on every read.
            // ToMemoryStream uses it to test whether an image's raw format can be written back as
            // is.
            get { return ImageCodecInfo.GetImageEncoders().Select(info => info.FormatID).ToArray(); }
        }

        #endregion


        #region 配型函数

        /// <summary>
        /// 转换为<see cref="MemoryStream"/>对象
        /// <remarks>注意：此函数不负责释放输入参数，需要由函数的调用写成释放</remarks>
        /// </summary>
        /// <param name="image"></param>
        /// <returns></returns>
        public static MemoryStream ToMemoryStream(this Image image)
        {
            // A null image yields a null stream rather than an exception, and ToBytes relies on
            // this.
            if (image == null)
            {
                return null;
            }

            // The stream is not disposed here, and after Save its position is at the end of the
            // written data, so a reader must rewind it before reading.
            var mem = new MemoryStream();
            // Keeps the original encoding when an encoder for RawFormat is installed. Otherwise,
            // for example for a bitmap created in memory whose raw format has no encoder, it falls
            // back to BMP so Save has a format it can write.
            image.Save(mem, EncoderGuids.Contains(image.RawFormat.Guid) ? image.RawFormat : ImageFormat.Bmp);
            return mem;
        }

        /// <summary>
        /// 转换为数据流
        /// </summary>
        /// <param name="image"></param>
        /// <returns></returns>
        public static byte[] ToBytes(this Image image)
        {
            // A using block on a null stream is allowed, so a null image passes through to the
            // null-conditional below.
            using (var mem = image.ToMemoryStream())
            {
                // ToArray copies the whole buffer regardless of the stream position left by Save.
                return mem?.ToArray();
            }
        }


        /// <summary>
        /// 转换为数据流
        /// </summary>
        /// <param name="icon"></param>
        /// <returns></returns>
        public static byte[] ToBytes(this Icon icon)
        {
            if (icon == null)
            {
                return null;
            }

            using (var fs = new MemoryStream())
            {
                // Icon.Save writes the icon in ICO format, so the bytes can be loaded back as an
                // Icon.
                icon.Save(fs);
                return fs.ToArray();
            }
        }

        #endregion


        #region 操作函数

        /// <summary>
        /// 设置图像的透明度
        /// </summary>
        /// <param name="image"></param>
        /// <param name="alpha">
        /// <para>0-完全透明</para>
        /// <para>1-255-不透明</para>
        /// <para><see cref="int.MaxValue"/>-灰度透明处理</para>
        /// </param>
        /// <returns>新的图像</returns>
        /// <remarks>采用半色调平均法实现</remarks>
        /// <remarks><see cref="IndexedPixelFormats"/>未实现各索引点格式的算法求解</remarks>
        public static Image AlphaImage(this Image image, byte alpha)
        {
            if (image == null)
            {
                return null;
            }

            // Always 32bpp ARGB, whatever the source format, because the result needs an alpha
            // channel to hold the new transparency.
            var img = new Bitmap(image.Width, image.Height,
                PixelFormat.Format32bppArgb);
            using (var graphics = Graphics.FromImage(img))
            {
                graphics.PixelOffsetMode = PixelOffsetMode.Half; // 像素偏移模式，表示消除锯齿
                using (var attributes = new ImageAttributes())
                {
                    // Only the alpha diagonal differs from identity, so every pixel's alpha is
                    // multiplied by alpha/255. For example, alpha 128 gives a factor of about
                    // 0.502, and a fully opaque pixel ends with alpha of about 128. Alpha 0 makes
                    // every pixel fully transparent.
                    var point = new ColorMatrix(new[]
                        {
                            new float[] {1, 0, 0, 0, 0},
                            new float[] {0, 1, 0, 0, 0},
                            new float[] {0, 0, 1, 0, 0},
                            new float[] {0, 0, 0, alpha.Clamp<byte>(0, 255) / 255.0f, 0},
                            new float[] {0, 0, 0, 0, 1}
                        });
                    attributes.SetColorMatrix(point, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
                    // Draws the whole source at its pixel size onto the equally sized target, so
                    // only the colour matrix changes the pixels.
                    graphics.DrawImage(image, new Rectangle(Point.Empty, img.Size), 0, 0, image.Width, image.Height,
                        GraphicsUnit.Pixel, attributes);
                }
            }
            return img;
        }


        /// <summary>
        /// 缩放图片
        /// </summary>
        /// <param name="image"></param>
        /// <param name="size">目标矩形大小</param>
        /// <param name="sizeMode">尺寸模式，如果为<see cref="ImageLayout.Zoom"/>，则原顺序缩放；如果为<see cref="ImageLayout.Stretch"/>则拉伸</param>
        /// <param name="interpolationMode">缩放模式</param>
        /// <returns>新的图像</returns>
        public static Image ScaleImage(this Image image, Size size, ImageLayout sizeMode = ImageLayout.Zoom,
            InterpolationMode interpolationMode = InterpolationMode.HighQualityBicubic)
        {
            if (image == null)
            {
                return null;
            }

            // An equal target size returns a clone, so the caller always receives an image it owns
            // and can dispose separately from the input.
            var size0 = image.Size;
            if (size == size0)
            {
                return image.Clone() as Image;
            }
            RectangleF rectFrom, rectTo;
            // ReSharper disable once PossibleLossOfFraction
            switch (sizeMode)
            {
                // Copies the top-left overlap of source and target unscaled. Any part of the
                // target outside that overlap is not drawn.
                case ImageLayout.None:
                    rectFrom = new RectangleF(0, 0, Math.Min(size0.Width, size.Width), Math.Min(size0.Height, size.Height));
                    rectTo = new RectangleF(0, 0, Math.Min(size0.Width, size.Width), Math.Min(size0.Height, size.Height));
                    break;
                // Without scaling, a larger source is cropped around its centre and a smaller one
                // is placed in the centre of the target. For example, a 200x100 source into
                // 100x100 takes x 50..150 from the source and draws it at (0,0). A 50x50 source
                // into 100x100 is drawn at (25,25).
                case ImageLayout.Center:
                    rectFrom = new RectangleF(size0.Width > size.Width ? (size0.Width - size.Width) / 2f : 0,
                                              size0.Height > size.Height ? (size0.Height - size.Height) / 2f : 0,
                                              Math.Min(size0.Width, size.Width), Math.Min(size0.Height, size.Height));
                    rectTo = new RectangleF(size0.Width < size.Width ? (size.Width - size0.Width) / 2f : 0,
                                            size0.Height < size.Height ? (size.Height - size0.Height) / 2f : 0,
                                            Math.Min(size0.Width, size.Width), Math.Min(size0.Height, size.Height));
                    break;
                // Maps the full source onto the full target, so the aspect ratio changes whenever
                // the two ratios differ.
                case ImageLayout.Stretch:
                    rectFrom = new Rectangle(Point.Empty, size0);
                    rectTo = new Rectangle(Point.Empty, size);
                    break;
                // Fits the source inside the target with the smaller of the two scale factors and
                // centres it on the other axis. Example: 400x200 into 100x100 gives ratioX 0.25
                // and ratioY 0.5. ratioX wins, so rectTo is (0, 25, 100, 50), leaving 25-pixel
                // undrawn bands above and below.
                case ImageLayout.Zoom:
                    rectFrom = new Rectangle(Point.Empty, size0);
                    var ratioX = (float)size.Width / size0.Width;
                    var ratioY = (float)size.Height / size0.Height;
                    rectTo = new RectangleF(ratioX < ratioY ? 0 : (size.Width - size0.Width * ratioY) / 2f,
                                            ratioX < ratioY ? (size.Height - size0.Height * ratioX) / 2f : 0,
                                            ratioX < ratioY ? size.Width : size0.Width * ratioY,
                                            ratioX < ratioY ? size0.Height * ratioX : size.Height);
                    break;
                // Tile and any other layout value are rejected.
                default:
                    throw new NotSupportedException("ScaleImage");
            }
            // A zero or negative target width or height makes this Bitmap constructor throw before
            // any drawing happens.
            var img = new Bitmap(size.Width, size.Height,
                IndexedPixelFormats.Contains(image.PixelFormat) ? PixelFormat.Format32bppArgb : image.PixelFormat);
            using (var g = Graphics.FromImage(img))
            {
                g.InterpolationMode = interpolationMode;
                g.PixelOffsetMode = PixelOffsetMode.Half;
                // Half pixel offset together with the chosen interpolation mode controls how edge
                // pixels are sampled when the source rectangle is scaled into rectTo.
                g.DrawImage(image, rectTo, rectFrom, GraphicsUnit.Pixel);
            }
            return img;
        }


        /// <summary>
        /// 剪裁图片
        /// </summary>
        /// <param name="image"></param>
        /// <param name="rect">目标矩形区域</param>
        /// <returns>新的图像</returns>
        public static Image ClipImage(this Image image, Rectangle rect)
        {
            if (image == null)
            {
                return null;
            }

            // A rectangle at the origin covering the whole image returns a clone instead of
            // redrawing it.
            if (rect.Location.IsEmpty && rect.Size == image.Size)
            {
                return image.Clone() as Image;
            }

            var img = new Bitmap(rect.Width, rect.Height,
                IndexedPixelFormats.Contains(image.PixelFormat) ? PixelFormat.Format32bppArgb : image.PixelFormat);
            using (var g = Graphics.FromImage(img))
            {
                g.PixelOffsetMode = PixelOffsetMode.Half;
                // Parts of rect that lie outside the source image have no source pixels and are
                // left undrawn in the result.
                g.DrawImage(image, new Rectangle(Point.Empty, img.Size), rect, GraphicsUnit.Pixel);
            }
            return img;
        }


        /// <summary>
        /// 旋转翻转图像
        /// </summary>
        /// <param name="image"></param>
        /// <param name="rotateFlip"></param>
        /// <returns>新的图像</returns>
        /// <remarks>
        /// <c>System.Drawing.RotateFlipType.Rotate180FlipX</c>
        /// <para>这种模式由九位字节组成，高四位表示水平、垂直负反转（<see cref="RotateFlipType.RotateNoneFlipY"/>、<see cref="RotateFlipType.RotateNoneFlipX"/>和<see cref="RotateFlipType.RotateNoneFlipXY"/>），低五位表示旋转角度（0，90，180，270）</para>
        /// </remarks>
        public static Image RotateFlipImage(this Image image, RotateFlipType rotateFlip)
        {
            if (image == null)
            {
                return null;
            }

            // RotateFlip changes its image in place, so it is applied to a clone to leave the
            // caller's image untouched.
            var img = image.Clone() as Image;
            // RotateNoneFlipNone would leave the clone unchanged, so the call is skipped.
            if (img != null && rotateFlip != RotateFlipType.RotateNoneFlipNone)
            {
                img.RotateFlip(rotateFlip);
            }
            return img;
        }


        /// <summary>
        /// 图片变为灰度
        /// </summary>
        /// <param name="image"></param>
        /// <returns>新的图像</returns>
        public static Image GrayImage(this Image image)
        {
            if (image == null)
            {
                return null;
            }

            var img = new Bitmap(image.Width, image.Height,
                IndexedPixelFormats.Contains(image.PixelFormat) ? PixelFormat.Format32bppArgb : image.PixelFormat);
            using (var graphics = Graphics.FromImage(img))
            {
                graphics.PixelOffsetMode = PixelOffsetMode.Half;
                using (var attributes = new ImageAttributes())
                {
                    // GDI+ treats each colour as a row vector times this matrix. Every output
                    // channel therefore becomes 0.3R + 0.59G + 0.11B. For example, pure red
                    // (255,0,0) turns into grey of about 76.5 in each channel, while alpha passes
                    // through unchanged.
                    var point = new ColorMatrix(new[]
                        {
                            new float[] {0.3f, 0.3f, 0.3f, 0, 0},
                            new float[] {0.59f, 0.59f, 0.59f, 0, 0},
                            new float[] {0.11f, 0.11f, 0.11f, 0, 0},
                            new float[] {0, 0, 0, 1, 0},
                            new float[] {0, 0, 0, 0, 1}
                        });
                    attributes.SetColorMatrix(point, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
                    graphics.DrawImage(image, new Rectangle(Point.Empty, img.Size), 0, 0, image.Width, image.Height,
                        GraphicsUnit.Pixel, attributes);
                }
            }
            return img;
        }


        /// <summary>
        /// 图片变为反色
        /// <para><c>R，G，B</c>分别变成其互补颜色</para>
        /// </summary>
        /// <param name="image"></param>
        /// <returns>新的图像</returns>
        public static Image InverseImage(this Image image)
        {
            if (image == null)
            {
                return null;
            }

            var img = new Bitmap(image.Width, image.Height,
                IndexedPixelFormats.Contains(image.PixelFormat) ? PixelFormat.Format32bppArgb : image.PixelFormat);
            using (var graphics = Graphics.FromImage(img))
            {
                graphics.PixelOffsetMode = PixelOffsetMode.Half;
                using (var attributes = new ImageAttributes())
                {
                    // With channels in 0..1, the -1 diagonal plus the translation row gives 1 - c
                    // for R, G and B, so 0.2 becomes 0.8. The translation row also adds 1 to
                    // alpha, which saturates it, so the result is fully opaque.
                    var point = new ColorMatrix(new[]
                        {
                            new float[] {-1, 0, 0, 0, 0},
                            new float[] {0, -1, 0, 0, 0},
                            new float[] {0, 0, -1, 0, 0},
                            new float[] {0, 0, 0, 1, 0},
                            new float[] {1, 1, 1, 1, 1}
                        });
                    attributes.SetColorMatrix(point, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
                    graphics.DrawImage(image, new Rectangle(Point.Empty, img.Size), 0, 0, image.Width, image.Height,
                        GraphicsUnit.Pixel, attributes);
                }
            }
            return img;
        }


        /// <summary>
        /// 添加圆角边框
        /// </summary>
        /// <param name="image"></param>
        /// <param name="size">绘制的图像尺寸</param>
        /// <param name="cornerRadius">绘制的曲线半径</param>
        /// <param name="scaleX">X方向缩放比例</param>
        /// <param name="scaleY">Y方向缩放比例</param>
        /// <returns>新的图像</returns>
        public static Image CornerRadiusBorderImage(this Image image, Size size, ArcRadiusF cornerRadius, float scaleX = 1f,
            float scaleY = 1f)
        {
            // Color.Empty tells the main overload to skip the tint overlay.
            return image.CornerRadiusBorderImage(size, cornerRadius, Color.Empty, scaleX, scaleY);
        }


        /// <summary>
        /// 添加圆角边框
        /// </summary>
        /// <param name="image"></param>
        /// <param name="size">绘制的图像尺寸</param>
        /// <param name="cornerRadius">绘制的曲线半径</param>
        /// <param name="maskColor">蒙版颜色</param>
        /// <param name="scaleX">X方向缩放比例</param>
        /// <param name="scaleY">Y方向缩放比例</param>
        /// <returns>新的图像</returns>
        /// <exception cref="ExternalException">A generic error occurred in GDI+.</exception>
        /// <seealso href="http://www.codeproject.com/Articles/1975/True-Alpha-Transparency-with-NET-Part-II-How-to" />
        public static unsafe Image CornerRadiusBorderImage(this Image image, Size size, ArcRadiusF cornerRadius,
            Color maskColor,
            float scaleX = 1f, float scaleY = 1f)
        {
            // Null is returned for a non-positive size, because a bitmap of that size cannot be
            // created.
            if (image == null || size.Width <= 0 || size.Height <= 0)
            {
                return null;
            }
            // 缩放绘制的图片
            var img = new Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb);
            using (var graphics = Graphics.FromImage(img))
            {
                // The source is first stretched to exactly size. All later steps work on this
                // 32bpp ARGB copy, whose alpha channel is overwritten below.
                graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
                graphics.PixelOffsetMode = PixelOffsetMode.Half;
                graphics.DrawImage(image, new Rectangle(Point.Empty, img.Size));
            }
            // 线条边框
            var lineWeight = 2 * scaleX;
            // 组合图片
            using (var maskBmp = new Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb))
            {
                // The mask bitmap is used only for its alpha channel. Whatever the white fill
                // reaches becomes the alpha pattern for img.
                using (var graphics = Graphics.FromImage(maskBmp))
                {
                    graphics.SmoothingMode = SmoothingMode.AntiAlias;
                    graphics.PixelOffsetMode = PixelOffsetMode.Half;
                    var rect = new RectangleF(Point.Empty, size);
                    var rect2 = rect;
                    // The inner rectangle is inset by lineWeight on every side. With scaleX 1 this
                    // is 2 pixels, so the band between rect and rect2 is 2 pixels wide.
                    rect2.Inflate(-lineWeight, -lineWeight);
                    using (var graphicsPath = GraphicsExt.CreateRoundPath(rect2, cornerRadius, scaleX, scaleY))
                    using (var region = new Region(graphicsPath))
                    {
                        // Each Union adds a lineWeight-thick strip along one outer edge. The strip
                        // is shortened at both ends by twice the corner radii times scaleX, so it
                        // stops before the curved corners.
                        region.Union(new RectangleF(rect.Left + cornerRadius.LeftTop * scaleX * 2,
                            rect.Top, rect.Width - (cornerRadius.LeftTop + cornerRadius.RightTop) * scaleX * 2,
                            lineWeight));
                        region.Union(new RectangleF(rect.Left + cornerRadius.LeftBottom * scaleX * 2,
                            rect.Bottom - lineWeight, rect.Width - (cornerRadius.LeftBottom + cornerRadius.RightBottom) * scaleX * 2,
                            lineWeight));
                        region.Union(new RectangleF(rect.Left, rect.Top + cornerRadius.LeftTop * scaleX * 2,
                            lineWeight, rect.Height - (cornerRadius.LeftTop + cornerRadius.LeftBottom) * scaleX * 2));
                        region.Union(new RectangleF(rect.Right - lineWeight,
                            rect.Top + cornerRadius.RightTop * scaleX * 2, lineWeight,
                            rect.Height - (cornerRadius.RightTop + cornerRadius.RightBottom) * scaleX * 2));
                        // Everything inside the region is clipped out, so the white fill below
                        // reaches only pixels of the outer rounded rectangle that lie outside the
                        // inner rounded area and the four edge strips.
                        graphics.ExcludeClip(region);
                        using (var brush = new SolidBrush(Color.White))
                        {
                            graphics.DrawRoundRectangle(new RoundRectangleArgs
                            {
                                Rectangle = rect,
                                CornerRadius = cornerRadius,
                                DrawBackground = true,
                                BackgroundBrush = brush,
                                ScaleX = scaleX,
                                ScaleY = scaleY
                            });
                        }
                        // Clearing the clip ends the exclusion while the Graphics is still in use,
                        // before the region is disposed.
                        graphics.ResetClip();
                    }
                }
                // 图片数据操作
                var bitmapData = img.LockBits(new Rectangle(Point.Empty, img.Size), ImageLockMode.ReadWrite,
                    img.PixelFormat);
                try
                {
                    var bitmapData2 = maskBmp.LockBits(new Rectangle(Point.Empty, maskBmp.Size), ImageLockMode.ReadOnly,
                        img.PixelFormat);
                    try
                    {
                        // In Format32bppArgb every pixel is 4 bytes, so the stride has no padding.
                        // Stride times height then covers every pixel of both bitmaps, which share
                        // size and format. The checked arithmetic throws on overflow instead of
                        // wrapping past the buffer.
                        var len = checked(bitmapData.Stride * img.Height);
                        var scan = (byte*)bitmapData2.Scan0.ToPointer();
                        var pointer = (byte*)bitmapData.Scan0.ToPointer();
                        // Each 32bpp ARGB pixel is stored in memory as B, G, R, A, so offset 3 and
                        // every fourth byte after it is an alpha byte. Only alpha is copied from
                        // the mask, and the colour bytes of img stay as drawn.
                        for (var alpha = 3; alpha < len; alpha = checked(alpha + 4))
                        {
                            *(pointer + alpha) = *(scan + alpha);
                        }
                    }
                    finally
                    {
                        // Each LockBits is paired with UnlockBits in a finally block, so both
                        // bitmaps are unlocked even if the copy throws.
                        maskBmp.UnlockBits(bitmapData2);
                    }
                }
                finally
                {
                    img.UnlockBits(bitmapData);
                }
            }
            // The tint is filled over the rounded rectangle after the alpha copy, so it blends
            // onto the masked image instead of being erased by the mask.
            if (maskColor != Color.Empty)
            {
                using (var brush = new SolidBrush(maskColor))
                using (var graphics = Graphics.FromImage(img))
                {
                    graphics.SmoothingMode = SmoothingMode.AntiAlias;
                    graphics.PixelOffsetMode = PixelOffsetMode.Half;
                    graphics.DrawRoundRectangle(new RoundRectangleArgs
                    {
                        Rectangle = new Rectangle(Point.Empty, img.Size),
                        CornerRadius = cornerRadius,
                        DrawBackground = true,
                        BackgroundBrush = brush,
                        ScaleX = scaleX,
                        ScaleY = scaleY
                    });
                }
            }
            return img;
        }


        /// <summary>
        /// 组合图片（上下组合）
        /// </summary>
        /// <param name="imageUp"></param>
        /// <param name="imageDown"></param>
        /// <param name="heightDown"></param>
        /// <returns>新的图像</returns>
        /// <remarks>为了保证可用性，两个原图的尺寸和像素格式必须一致</remarks>
        public static Image CombineImageUpDown(this Image imageUp, Image imageDown, int heightDown)
        {
            // A missing image or a non-positive lower height returns null before anything is
            // allocated.
            if (imageUp == null || imageDown == null || heightDown <= 0)
            {
                return null;
            }
            // 保证可用性必须一致
            var img = new Bitmap(imageUp.Width, imageUp.Height + heightDown,
                IndexedPixelFormats.Contains(imageUp.PixelFormat) ? PixelFormat.Format32bppArgb : imageUp.PixelFormat);
            using (var graphics = Graphics.FromImage(img))
            {
                graphics.PixelOffsetMode = PixelOffsetMode.Half;
                graphics.DrawImageUnscaled(imageUp, 0, 0);
                // The source rectangle is only 1 pixel wide, so the leftmost column of imageDown's
                // first heightDown rows is stretched across the full width. For example, with
                // heightDown 20 and width 300, each of those 20 pixels fills a 300-pixel row below
                // imageUp.
                graphics.DrawImage(imageDown, new Rectangle(0, imageUp.Height, img.Width, heightDown), 0, 0, 1,
                    heightDown, GraphicsUnit.Pixel);
            }
            return img;
        }

        #endregion
    }
}
