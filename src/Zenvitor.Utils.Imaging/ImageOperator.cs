using System.Drawing;
using System.Drawing.Imaging;

namespace Zenvitor.Utils.Imaging
{
    /// <summary>
    /// Copies and blank images for the editors. Every method returns a new image the caller owns,
    /// or null when there is nothing to copy.
    /// </summary>
    public static class ImageOperator
    {
        public static Image Clone(Image image)
        {
            return image == null ? null : CloneArea(image, new Rectangle(Point.Empty, image.Size), PixelFormat.DontCare);
        }

        public static Bitmap Clone(Image image, PixelFormat format)
        {
            return image == null ? null : CloneArea(image, new Rectangle(Point.Empty, image.Size), format);
        }

        public static Image CloneArea(Image image, Rectangle area)
        {
            return CloneArea(image, area, PixelFormat.DontCare);
        }

        /// <summary>
        /// The part of image inside area (cut to the image's bounds); DontCare keeps the image's
        /// own format, and an indexed format becomes 32bpp ARGB so the copy can be drawn on.
        /// </summary>
        public static Bitmap CloneArea(Image image, Rectangle area, PixelFormat format)
        {
            if (image == null)
            {
                return null;
            }
            area.Intersect(new Rectangle(Point.Empty, image.Size));
            if (area.Width <= 0 || area.Height <= 0)
            {
                return null;
            }
            if (format == PixelFormat.DontCare)
            {
                format = image.PixelFormat;
            }
            if ((format & PixelFormat.Indexed) != 0 || format == PixelFormat.Undefined)
            {
                format = PixelFormat.Format32bppArgb;
            }
            Bitmap result = CreateEmptyBitmap(area.Width, area.Height, format, Color.Empty, image.HorizontalResolution, image.VerticalResolution);
            using (Graphics graphics = Graphics.FromImage(result))
            {
                graphics.DrawImage(image, new Rectangle(Point.Empty, area.Size), area, GraphicsUnit.Pixel);
            }
            return result;
        }

        /// <summary>
        /// A bitmap filled with background (an empty colour leaves it transparent).
        /// </summary>
        public static Bitmap CreateEmptyBitmap(int width, int height, PixelFormat format, Color background, float horizontalResolution, float verticalResolution)
        {
            Bitmap bitmap = new Bitmap(width, height, format);
            if (horizontalResolution > 0 && verticalResolution > 0)
            {
                bitmap.SetResolution(horizontalResolution, verticalResolution);
            }
            if (!background.IsEmpty)
            {
                using (Graphics graphics = Graphics.FromImage(bitmap))
                {
                    graphics.Clear(background);
                }
            }
            return bitmap;
        }
    }
}
