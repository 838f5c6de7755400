/*
 * Static helpers for WPF images: pixel size, rasterizing drawing and Direct3D sources into
 * bitmaps, resetting DPI to 96, finding a file's container format, reading an orientation tag,
 * mapping rectangles through rotation, flip and crop, tinting, and shrinking images to a maximum
 * or screen size. Orientation ties these together: GetExifRotateFlip reads a RotateFlipType from
 * bitmap metadata, the TryGet...Value methods turn it into scale signs and an angle, and
 * LimitSizeImage applies those as transforms before any downscale. PixelSize and AdjustRect swap
 * width and height for the quarter-turn cases, so sizes match the displayed orientation. Many
 * methods catch every exception and return a neutral value: an empty string, no rotation, false,
 * null or the input unchanged.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Zenvitor.Infrastructure.Extension;
using Zenvitor.LightEditorPro.Infrastructure.Extension;
using RotateFlipType = System.Drawing.RotateFlipType;

namespace Zenvitor.LightEditorPro.DependencyProperties
{
    /// <summary>
    /// ImageSource extensions.
    /// </summary>
    internal static class ImageSourceExt
    {
        private static readonly Guid GUID_ContainerFormatBmp = new Guid(0x0af1d87e, 0xfcfe, 0x4188, 0xbd, 0xeb, 0xa7, 0x90, 0x64, 0x71, 0xcb, 0xe3);

        private static readonly Guid GUID_ContainerFormatPng = new Guid(0x1b7cfaf4, 0x713f, 0x473c, 0xbb, 0xcd, 0x61, 0x37, 0x42, 0x5f, 0xae, 0xaf);

        private static readonly Guid GUID_ContainerFormatIco = new Guid(0xa3a860c4, 0x338f, 0x4c17, 0x91, 0x9a, 0xfb, 0xa4, 0xb5, 0x62, 0x8f, 0x21);

        private static readonly Guid GUID_ContainerFormatJpeg = new Guid(0x19e4a5aa, 0x5662, 0x4fc5, 0xa0, 0xc0, 0x17, 0x58, 0x02, 0x8e, 0x10, 0x57);

        private static readonly Guid GUID_ContainerFormatTiff = new Guid(0x163bcc30, 0xe2e9, 0x4f0b, 0x96, 0x1d, 0xa3, 0xe9, 0xfd, 0xb7, 0x88, 0xa3);

        private static readonly Guid GUID_ContainerFormatGif = new Guid(0x1f8a5601, 0x7d4d, 0x4cbd, 0x9c, 0x82, 0x1b, 0xc8, 0xd4, 0xee, 0xb9, 0xa5);

        /// <summary>
        /// Maps a decoder's container format GUID to the short lower-case name that
        /// GetImageFormatString returns. A GUID missing from the map is reported as an empty
        /// string.
        /// </summary>
        public static readonly IDictionary<Guid, string> FormatMap = new Dictionary<Guid, string>()
        {
            {
                GUID_ContainerFormatBmp,
                "bmp"
            },
            {
                GUID_ContainerFormatPng,
                "png"
            },
            {
                GUID_ContainerFormatIco,
                "ico"
            },
            {
                GUID_ContainerFormatJpeg,
                "jpeg"
            },
            {
                GUID_ContainerFormatTiff,
                "tiff"
            },
            {
                GUID_ContainerFormatGif,
                "gif"
            }
        };

        /// <summary>
        /// Gets the size of an ImageSource.
        /// </summary>
        /// <param name="image">The ImageSource.</param>
        /// <param name="rotateFlip">Access exif rotateFlip attached to image.</param>
        /// <returns>Size.</returns>
        public static Size PixelSize(this ImageSource image, RotateFlipType? rotateFlip = null)
        {
            // Only the four quarter-turn values set rotated. A null value, the half-turn values
            // and the flip-only values keep width and height in their stored order.
            bool rotated = false;
            switch (rotateFlip)
            {
                case RotateFlipType.Rotate90FlipNone:
                case RotateFlipType.Rotate270FlipNone:
                case RotateFlipType.Rotate90FlipX:
                case RotateFlipType.Rotate270FlipX:
                    rotated = true;
                    break;
            }

            // BitmapSource and D3DImage report integer pixel dimensions, and any other ImageSource
            // falls back to its Width and Height. A null image gives Size.Empty. For example, a
            // 4000x3000 bitmap with Rotate90FlipNone gives 3000x4000.
            return image?.SafeInvoke(() =>
                (image as BitmapSource)?.Let(v => rotated ? new Size(v.PixelHeight, v.PixelWidth) : new Size(v.PixelWidth, v.PixelHeight)) ??
                (image as D3DImage)?.Let(v => rotated ? new Size(v.PixelHeight, v.PixelWidth) : new Size(v.PixelWidth, v.PixelHeight)) ??
                (rotated ? new Size(image.Height, image.Width) : new Size(image.Width, image.Height))) ?? Size.Empty;
        }

        public static BitmapSource ToBitmapSource(this ImageSource imageSource)
        {
            // Fractional sizes are rounded up, so the render target covers the whole source. For
            // example, 100.2 x 50 becomes 101 x 50.
            var pixelSize = imageSource.PixelSize();
            int width = (int)Math.Ceiling(pixelSize.Width);
            int height = (int)Math.Ceiling(pixelSize.Height);
            // Only D3DImage and DrawingImage are drawn into a new 96-DPI Pbgra32 bitmap. A
            // BitmapSource is returned as it is, and any other ImageSource type gives null.
            if (imageSource is D3DImage || imageSource is DrawingImage)
            {
                var drawingVisual = new DrawingVisual();

                // The drawing context must be disposed before Render is called, because closing it
                // is what commits the drawn content to the visual.
                using (DrawingContext drawingContext = drawingVisual.RenderOpen())
                {
                    (imageSource as D3DImage)?.Let(v => drawingContext.DrawImage(v, new Rect(pixelSize)));
                    (imageSource as DrawingImage)?.Let(v => drawingContext.DrawDrawing(v.Drawing));
                }

                var bmp = new RenderTargetBitmap(width, height, 96, 96, PixelFormats.Pbgra32);
                bmp.Render(drawingVisual);
                return bmp;
            }

            return imageSource as BitmapSource;
        }

        /// <summary>
        /// When either DPI axis is not 96, the bitmap is rebuilt at 96 DPI with the same pixel
        /// width, height, format and palette. A null input, a 96-DPI input or any failure returns
        /// the argument unchanged, because the variable is only reassigned after Create succeeds.
        /// </summary>
        public static BitmapSource AdjustDPI(this BitmapSource bitmapSource)
        {
            if (bitmapSource != null)
            {
                try
                {
                    if (!bitmapSource.DpiX.ApproxEquals(96) || !bitmapSource.DpiY.ApproxEquals(96))
                    {
                        int width = bitmapSource.PixelWidth;
                        int height = bitmapSource.PixelHeight;
                        int bitsPerPixel = width * bitmapSource.Format.BitsPerPixel;
                        byte[] pixelBuffer = new byte[bitsPerPixel * height];
                        bitmapSource.CopyPixels(pixelBuffer, bitsPerPixel, 0);

                        bitmapSource = BitmapSource.Create(width, height, 96, 96, bitmapSource.Format, bitmapSource.Palette, pixelBuffer, bitsPerPixel);
                    }
                }
                catch
                {
                    // Just fail.
                }
            }

            return bitmapSource;
        }

        public static string GetImageFormatString(this string imgPath)
        {
            // A missing file, an unknown format or any decoding failure all give an empty string,
            // so callers cannot tell these cases apart.
            if (File.Exists(imgPath))
            {
                try
                {
                    // FileShare.ReadWrite lets the file be probed while another process has it
                    // open for writing. The stream closes when the result is returned.
                    using (var stream = new FileStream(imgPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        // DelayCreation with BitmapCacheOption.None avoids decoding pixels up
                        // front, so only the decoder's codec information is needed here.
                        var frame = BitmapFrame.Create(stream, BitmapCreateOptions.DelayCreation, BitmapCacheOption.None);
                        // A missing decoder or codec info becomes Guid.Empty, which is not in
                        // FormatMap, so it gives an empty string.
                        var format = frame.Decoder?.CodecInfo?.ContainerFormat ?? Guid.Empty;
                        return FormatMap.ContainsKey(format) ? FormatMap[format] : string.Empty;
                    }
                }
                catch
                {
                }
            }
            return string.Empty;
        }

        public static RotateFlipType GetExifRotateFlip(this BitmapSource bitmap)
        {
            try
            {
                if (bitmap?.Metadata is BitmapMetadata metadata)
                {
                    object obj = null;
                    // The tag is looked up under the APP1 path first and then under the root IFD
                    // path. If neither path exists, obj stays null.
                    if (metadata.ContainsQuery("/app1/ifd/{ushort=274}"))
                    {
                        obj = metadata.GetQuery("/app1/ifd/{ushort=274}");
                    }
                    else if (metadata.ContainsQuery("/ifd/{ushort=274}"))
                    {
                        obj = metadata.GetQuery("/ifd/{ushort=274}");
                    }
                    // A value that is absent or not a ushort counts as 0. Like 1, and anything
                    // above 8, it falls through to RotateNoneFlipNone. For example, a stored 6
                    // gives Rotate90FlipNone and a stored 3 gives Rotate180FlipNone.
                    switch (obj as ushort? ?? 0)
                    {
                        case 2:
                            return RotateFlipType.RotateNoneFlipX;
                        case 3:
                            return RotateFlipType.Rotate180FlipNone;
                        case 4:
                            return RotateFlipType.Rotate180FlipX;
                        case 5:
                            return RotateFlipType.Rotate90FlipX;
                        case 6:
                            return RotateFlipType.Rotate90FlipNone;
                        case 7:
                            return RotateFlipType.Rotate270FlipX;
                        case 8:
                            return RotateFlipType.Rotate270FlipNone;
                    }
                }
            }
            catch
            {
            }
            return RotateFlipType.RotateNoneFlipNone;
        }

        public static RotateFlipType GetExifRotateFlip(this FileInfo file)
        {
            try
            {
                // A null file or a missing path gives RotateNoneFlipNone without opening anything.
                if (File.Exists(file?.FullName))
                {
                    using (var stream = file.OpenRead())
                    {
                        // The frame is read inside the using block, because with no caching it
                        // still reads from the stream, which is disposed once the result is
                        // returned.
                        return GetExifRotateFlip(BitmapFrame.Create(stream, BitmapCreateOptions.DelayCreation, BitmapCacheOption.None));
                    }
                }
            }
            catch
            {
            }
            return RotateFlipType.RotateNoneFlipNone;
        }

        public static bool TryGetExifRotateFlipValue(this BitmapSource bitmap, out double scaleX, out double scaleY, out double angle)
        {
            // Combines the metadata lookup with the plain mapping. A bitmap without an orientation
            // value returns false with scales 1, 1 and angle 0.
            return GetExifRotateFlip(bitmap).TryGetRotateFlipValue(out scaleX, out scaleY, out angle);
        }

        public static bool TryGetRotateFlipValue(this RotateFlipType rotateFlip, out bool flipX, out bool flipY, out int angle)
        {
            flipX = false;
            flipY = false;
            angle = 0;
            try
            {
                // Each of the seven non-identity cases returns true. RotateNoneFlipNone, or any
                // value not listed, returns false with no flip and angle 0. Here Rotate180FlipX is
                // a vertical flip with no rotation, and Rotate270FlipX is a vertical flip with 90
                // degrees.
                switch (rotateFlip)
                {
                    case RotateFlipType.RotateNoneFlipX:
                        flipX = true;
                        flipY = false;
                        angle = 0;
                        return true;
                    case RotateFlipType.Rotate180FlipNone:
                        flipX = false;
                        flipY = false;
                        angle = 180;
                        return true;
                    case RotateFlipType.Rotate180FlipX:
                        flipX = false;
                        flipY = true;
                        angle = 0;
                        return true;
                    case RotateFlipType.Rotate90FlipX:
                        flipX = true;
                        flipY = false;
                        angle = 90;
                        return true;
                    case RotateFlipType.Rotate90FlipNone:
                        flipX = false;
                        flipY = false;
                        angle = 90;
                        return true;
                    case RotateFlipType.Rotate270FlipX:
                        flipX = false;
                        flipY = true;
                        angle = 90;
                        return true;
                    case RotateFlipType.Rotate270FlipNone:
                        flipX = false;
                        flipY = false;
                        angle = 270;
                        return true;
                }
            }
            catch
            {
            }
            return false;
        }

        public static bool TryGetRotateFlipValue(this RotateFlipType rotateFlip, out double scaleX, out double scaleY, out double angle)
        {
            if (rotateFlip.TryGetRotateFlipValue(out bool flipX, out bool flipY, out int _angle))
            {
                // A flipped axis becomes the scale factor -1 and an unflipped one 1, so the values
                // can feed a ScaleTransform directly. For example, Rotate90FlipX gives scaleX -1,
                // scaleY 1 and angle 90.
                scaleX = flipX ? -1 : 1;
                scaleY = flipY ? -1 : 1;
                angle = _angle;
                return true;
            }
            else
            {
                // On false the outputs are the identity values 1, 1 and 0, so callers may apply
                // them without checking the result.
                scaleX = 1;
                scaleY = 1;
                angle = 0;
                return false;
            }
        }

        public static bool TryGetExifRotateFlipValueFlipFirst(this BitmapSource bitmap, out double scaleX, out double scaleY, out double angle)
        {
            // Same as TryGetExifRotateFlipValue, but it uses the flip-first mapping, which
            // LimitSizeImage relies on.
            return GetExifRotateFlip(bitmap).TryGetRotateFlipValueFlipFirst(out scaleX, out scaleY, out angle);
        }

        public static bool TryGetRotateFlipValueFlipFirst(this RotateFlipType rotateFlip, out bool flipX, out bool flipY, out int angle)
        {
            flipX = false;
            flipY = false;
            angle = 0;
            try
            {
                // This mapping differs from TryGetRotateFlipValue only in the quarter-turn flip
                // cases. Rotate90FlipX gives a horizontal flip with 270 degrees, and
                // Rotate270FlipX gives a horizontal flip with 90 degrees. Rotate180FlipX is the
                // only case here that flips vertically.
                switch (rotateFlip)
                {
                    case RotateFlipType.RotateNoneFlipX:
                        flipX = true;
                        flipY = false;
                        angle = 0;
                        return true;
                    case RotateFlipType.Rotate180FlipNone:
                        flipX = false;
                        flipY = false;
                        angle = 180;
                        return true;
                    case RotateFlipType.Rotate180FlipX:
                        flipX = false;
                        flipY = true;
                        angle = 0;
                        return true;
                    case RotateFlipType.Rotate90FlipX:
                        flipX = true;
                        flipY = false;
                        angle = 270;
                        return true;
                    case RotateFlipType.Rotate90FlipNone:
                        flipX = false;
                        flipY = false;
                        angle = 90;
                        return true;
                    case RotateFlipType.Rotate270FlipX:
                        flipX = true;
                        flipY = false;
                        angle = 90;
                        return true;
                    case RotateFlipType.Rotate270FlipNone:
                        flipX = false;
                        flipY = false;
                        angle = 270;
                        return true;
                }
            }
            catch
            {
            }
            return false;
        }

        public static bool TryGetRotateFlipValueFlipFirst(this RotateFlipType rotateFlip, out double scaleX, out double scaleY, out double angle)
        {
            if (rotateFlip.TryGetRotateFlipValueFlipFirst(out bool flipX, out bool flipY, out int _angle))
            {
                // Converts the flip-first flags to -1 or 1 scale factors in the same way as the
                // other overload. A false result gives the identity values.
                scaleX = flipX ? -1 : 1;
                scaleY = flipY ? -1 : 1;
                angle = _angle;
                return true;
            }
            else
            {
                scaleX = 1;
                scaleY = 1;
                angle = 0;
                return false;
            }
        }

        public static Size LimitToScreenSize(this Size size)
        {
            // Empty, zero-width or zero-height sizes are returned unchanged.
            if (!size.IsEmpty && size.Width > 0 && size.Height > 0)
            {
                // The screen size is filled lazily by UIExt.EnsureParameters. If it is still
                // unknown after that call, the size is returned as it is.
                if (!UIExt.ScreenSize.HasValue)
                {
                    UIExt.EnsureParameters();
                }
                if (UIExt.ScreenSize.HasValue)
                {
                    // One uniform ratio fits both axes, and it is applied only when it shrinks the
                    // size. Each side is then truncated down to an even number. For example,
                    // 3002x1002 on a 1501x1200 screen gives ratio 0.5, so 1501x501 becomes
                    // 1500x500.
                    double ratio = Math.Min(UIExt.ScreenSize.Value.X / size.Width, UIExt.ScreenSize.Value.Y / size.Height);
                    if (ratio < 1)
                    {
                        size.Width = (int)((size.Width * ratio) / 2) * 2;
                        size.Height = (int)((size.Height * ratio) / 2) * 2;
                    }
                }
            }
            return size;
        }

        public static Rect AdjustRect(this Rect rectToSource, Rect cropToSource, Size sourceSize, Size targetSize, RotateFlipType rotateFlip = RotateFlipType.RotateNoneFlipNone)
        {
            // Maps a rectangle given in source pixels into target coordinates, where the source or
            // its crop is rotated or flipped and then fitted uniformly, centred, into targetSize.
            // An empty rect or an empty size returns the rect unchanged.
            if (!rectToSource.IsEmpty && !sourceSize.IsEmpty && !targetSize.IsEmpty)
            {
                // A crop counts as absent when it is empty, or when it starts at the origin and
                // covers the whole source size.
                bool isCropEmpty = cropToSource.IsEmpty || (cropToSource.Location == default(Point) && cropToSource.Size == sourceSize);
                Size rotatedSize;
                // The quarter-turn cases swap width and height, so the fit ratio uses the
                // displayed orientation. The half-turn and flip-only cases listed here keep them.
                switch (rotateFlip)
                {
                    case RotateFlipType.RotateNoneFlipNone:
                    case RotateFlipType.Rotate180FlipNone:
                    case RotateFlipType.RotateNoneFlipX:
                    case RotateFlipType.Rotate180FlipX:
                        rotatedSize = isCropEmpty ? new Size(sourceSize.Width, sourceSize.Height) : new Size(cropToSource.Width, cropToSource.Height);
                        break;
                    default:
                        rotatedSize = isCropEmpty ? new Size(sourceSize.Height, sourceSize.Width) : new Size(cropToSource.Height, cropToSource.Width);
                        break;
                }
                // For example, a 400x200 source with Rotate90FlipNone and no crop becomes 200x400.
                // A 300x300 target then gives ratio 0.75 and a 150x300 container, so the result is
                // offset 75 horizontally and 0 vertically.
                double ratio = Math.Min(targetSize.Width / rotatedSize.Width, targetSize.Height / rotatedSize.Height);
                Size containerSize = new Size(rotatedSize.Width * ratio, rotatedSize.Height * ratio);
                // With a crop, the rect is first moved into crop-relative coordinates, and the
                // crop size becomes the container for RotateFlipRect.
                Rect visibleRect = isCropEmpty
                    ? rectToSource
                    : new Rect(rectToSource.Location - (Vector)cropToSource.Location, rectToSource.Size);
                Rect result = visibleRect.RotateFlipRect(isCropEmpty ? sourceSize : cropToSource.Size, rotateFlip);
                // Scaling comes before offsetting, so the offset is in target units and centres
                // the fitted container.
                result.Scale(ratio, ratio);
                result.Offset((targetSize.Width - containerSize.Width) / 2, (targetSize.Height - containerSize.Height) / 2);
                return result;
            }
            return rectToSource;
        }

        public static Rect RotateFlipRect(this Rect rectToContainer, Size containerSize, RotateFlipType rotateFlip = RotateFlipType.RotateNoneFlipNone, bool revert = false)
        {
            // An empty rect, an empty container or RotateNoneFlipNone returns the rect unchanged.
            if (!rectToContainer.IsEmpty && !containerSize.IsEmpty && rotateFlip != RotateFlipType.RotateNoneFlipNone)
            {
                double midX = containerSize.Width / 2;
                double midY = containerSize.Height / 2;
                // Rotating a non-square container a quarter turn about its centre leaves it
                // displaced. Translating by (-delta, delta) moves it back to the origin. For
                // example, a 400x200 container has delta 100; after 90 degrees about (200,100) it
                // spans x 100..300 and y -100..300, and the translation moves it to x 0..200 and y
                // 0..400.
                double delta = midX - midY;
                Matrix matrix = Matrix.Identity;
                switch (rotateFlip)
                {
                    case RotateFlipType.Rotate90FlipNone:
                        // revert only negates the rotation angle. The flips and the centring
                        // translation stay the same.
                        matrix.RotateAt(90 * (revert ? -1 : 1), midX, midY);
                        matrix.Translate(-delta, delta);
                        break;
                    case RotateFlipType.Rotate180FlipNone:
                        matrix.RotateAt(180 * (revert ? -1 : 1), midX, midY);
                        break;
                    case RotateFlipType.Rotate270FlipNone:
                        matrix.RotateAt(270 * (revert ? -1 : 1), midX, midY);
                        matrix.Translate(-delta, delta);
                        break;
                    case RotateFlipType.RotateNoneFlipX:
                        matrix.ScaleAt(-1, 1, midX, midY);
                        break;
                    case RotateFlipType.Rotate90FlipX:
                        matrix.RotateAt(90 * (revert ? -1 : 1), midX, midY);
                        // Matrix operations append, so this flip acts after the rotation, about
                        // the same centre, and the translation acts last.
                        matrix.ScaleAt(-1, 1, midX, midY);
                        matrix.Translate(-delta, delta);
                        break;
                    case RotateFlipType.Rotate180FlipX:
                        matrix.RotateAt(180 * (revert ? -1 : 1), midX, midY);
                        matrix.ScaleAt(-1, 1, midX, midY);
                        break;
                    case RotateFlipType.Rotate270FlipX:
                        matrix.RotateAt(270 * (revert ? -1 : 1), midX, midY);
                        matrix.ScaleAt(-1, 1, midX, midY);
                        matrix.Translate(-delta, delta);
                        break;
                }
                // Rect.Transform gives the axis-aligned bounds of the transformed corners, so the
                // result is still a plain rectangle.
                rectToContainer.Transform(matrix);
            }
            return rectToContainer;
        }

        public static ImageSource Fill(this ImageSource image, Brush brush)
        {
            // Paints the brush through the image used as an opacity mask, over a rectangle of the
            // image's Width and Height. The result keeps the image's shape and alpha but takes the
            // brush's colour. A null image or brush, or any failure, returns the original image.
            if (image != null && brush != null)
            {
                try
                {
                    DrawingVisual drawingVisual = new DrawingVisual();
                    using (DrawingContext drawingContext = drawingVisual.RenderOpen())
                    {
                        drawingContext.PushOpacityMask(new ImageBrush(image));
                        drawingContext.DrawRectangle(brush, null, new Rect(new Size(image.Width, image.Height)));
                    }
                    DrawingGroup drawing = drawingVisual.Drawing;
                    if (drawing != null)
                    {
                        var result = new DrawingImage(drawing);
                        // The result is frozen when possible, so it can be used from threads other
                        // than the one that created it.
                        if (result.CanFreeze)
                        {
                            result.Freeze();
                        }
                        return result;
                    }
                }
                catch
                {
                }
            }
            return image;
        }

        public static object LimitSizeImage(this string file, Size? maxSize)
        {
            try
            {
                // A relative or malformed path makes the Uri constructor throw, which is caught,
                // so the method returns null.
                BitmapSource tempImage = BitmapFrame.Create(new Uri(file), BitmapCreateOptions.DelayCreation, BitmapCacheOption.None);
                if (tempImage.CanFreeze)
                {
                    tempImage.Freeze();
                }
                // The returned object is a byte array of PNG data with orientation and the size
                // limit already applied. Any failure gives null.
                tempImage = LimitSizeImage(tempImage, maxSize);
                using (var ms = new MemoryStream())
                {
                    var encoder = new PngBitmapEncoder();
                    encoder.Frames.Add(BitmapFrame.Create(tempImage));
                    encoder.Save(ms);
                    return ms.ToArray();
                }
            }
            catch
            {
            }
            return null;
        }

        public static BitmapSource LimitSizeImage(this BitmapSource image, Size? maxSize)
        {
            if (image != null)
            {
                // Transforms are collected in order: the orientation flip, the orientation
                // rotation, then the downscale. TransformedBitmap applies them together as one
                // group.
                List<Transform> transes = new List<Transform>();
                try
                {
                    // The flip-first mapping is used, and its scale is added before its rotation.
                    // Scale factors of 1 and an angle of 0 are skipped, so an upright image adds
                    // nothing.
                    if (image.TryGetExifRotateFlipValueFlipFirst(out double scaleX, out double scaleY, out double angle))
                    {
                        if (!scaleX.ApproxEquals(1) || !scaleY.ApproxEquals(1))
                        {
                            transes.Add(new ScaleTransform(scaleX, scaleY));
                        }
                        if (!angle.ApproxEquals(0))
                        {
                            transes.Add(new RotateTransform(angle));
                        }
                    }
                }
                catch
                {
                }
                try
                {
                    // Without maxSize the screen size is used, loaded lazily. If it stays unknown,
                    // size remains Size.Empty, whose negative-infinite sides fail the next check,
                    // so no downscale happens.
                    Size size = maxSize ?? Size.Empty;
                    if (!maxSize.HasValue)
                    {
                        if (!UIExt.ScreenSize.HasValue)
                        {
                            UIExt.EnsureParameters();
                        }
                        if (UIExt.ScreenSize.HasValue)
                        {
                            size = (Size)UIExt.ScreenSize.Value;
                        }
                    }
                    if (size.Width > 0 && size.Height > 0)
                    {
                        // The ratio uses the bitmap's stored PixelWidth and PixelHeight, not the
                        // rotated dimensions. For example, a 4000x3000 image with maxSize
                        // 2000x2000 gives min(0.5, 0.667) = 0.5.
                        double ratio = Math.Min(size.Width > 0 ? (size.Width / image.PixelWidth) : double.MaxValue, size.Height > 0 ? (size.Height / image.PixelHeight) : double.MaxValue);
                        if (ratio < 1)
                        {
                            transes.Add(new ScaleTransform(ratio, ratio));
                        }
                    }
                }
                catch
                {
                }
                // A TransformedBitmap is created only when some transform was added. Otherwise the
                // input bitmap goes on unchanged.
                if (transes.Any())
                {
                    image = new TransformedBitmap(image, new TransformGroup()
                    {
                        Children = new TransformCollection(transes)
                    });
                }
            }
            return image.TryFreeze();
        }
    }
}
