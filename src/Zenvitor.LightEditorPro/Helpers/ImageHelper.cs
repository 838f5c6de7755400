using System;
using System.Drawing;
using System.IO;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using log4net;

namespace Zenvitor.LightEditorPro.Helpers
{
    /// <summary>Images read from files without keeping the file open.</summary>
    public static class ImageHelper
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(ImageHelper));

        /// <summary>The image at path, or null when it is missing or unreadable.</summary>
        public static BitmapImage GetBitmapImage(string path)
        {
            return GetBitmapImageWithHeight(path, 0);
        }

        /// <summary>The image at path decoded at the given height (0: its own), or null.</summary>
        public static BitmapImage GetBitmapImageWithHeight(string path, int height)
        {
            if (!File.Exists(path)) return null;
            try
            {
                var bitmap = new BitmapImage();
                bitmap.BeginInit();
                bitmap.CacheOption = BitmapCacheOption.OnLoad;
                bitmap.StreamSource = new MemoryStream(File.ReadAllBytes(path));
                if (height > 0) bitmap.DecodePixelHeight = height;
                bitmap.EndInit();
                bitmap.Freeze();
                return bitmap;
            }
            catch (Exception ex)
            {
                log.WarnFormat("Error while reading image: {0}, {1}.", path, ex.Message);
                return null;
            }
        }
    }

    public static class CursorHelper
    {
        /// <summary>A cursor from a PNG resource (pack URI), its hot spot in the middle; the arrow when it cannot be read.</summary>
        public static Cursor CreateCursor(string packUri)
        {
            try
            {
                var info = System.Windows.Application.GetResourceStream(new Uri(packUri));
                if (info == null) return Cursors.Arrow;
                var png = new MemoryStream();
                info.Stream.CopyTo(png);
                var frame = BitmapFrame.Create(new MemoryStream(png.ToArray()));
                int width = frame.PixelWidth, height = frame.PixelHeight;
                // A .cur file holding the PNG: header, one directory entry, the image.
                var cur = new MemoryStream();
                var writer = new BinaryWriter(cur);
                writer.Write((short)0);
                writer.Write((short)2);
                writer.Write((short)1);
                writer.Write((byte)(width >= 256 ? 0 : width));
                writer.Write((byte)(height >= 256 ? 0 : height));
                writer.Write((short)0);
                writer.Write((short)(width / 2));
                writer.Write((short)(height / 2));
                writer.Write((int)png.Length);
                writer.Write(22);
                writer.Write(png.ToArray());
                cur.Position = 0;
                return new Cursor(cur);
            }
            catch (Exception)
            {
                return Cursors.Arrow;
            }
        }
    }

    /// <summary>The text layouts of the drawn captions.</summary>
    public static class StrFormat
    {
        public static StringFormat BothCentered { get; } = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center };
        public static StringFormat VCenteredHNear { get; } = new StringFormat { Alignment = StringAlignment.Near, LineAlignment = StringAlignment.Center };
    }

    public static class ObjectExt
    {
        /// <summary>The value is a number (its text parses as one).</summary>
        public static bool IsNumeric(this object value)
        {
            return value != null && double.TryParse(Convert.ToString(value), out _);
        }
    }
}
