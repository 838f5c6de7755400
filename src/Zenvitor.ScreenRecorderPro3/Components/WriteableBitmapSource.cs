using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace Zenvitor.ScreenRecorderPro3.Components
{
    /// <summary>A BGRA frame buffer of the player shown as one WriteableBitmap, made again when the size changes.</summary>
    public class WriteableBitmapSource : IDisposable
    {
        private WriteableBitmap bitmap;

        /// <summary>Copies a width x height BGRA frame (stride srcWidth * 4) into the bitmap.</summary>
        public void UpdateWriteableBitmap(IntPtr buffer, int width, int height, int srcWidth, int srcHeight)
        {
            if (buffer == IntPtr.Zero || width <= 0 || height <= 0)
                return;
            if (bitmap == null || bitmap.PixelWidth != width || bitmap.PixelHeight != height)
                bitmap = new WriteableBitmap(width, height, 96, 96, PixelFormats.Bgra32, null);
            bitmap.WritePixels(new Int32Rect(0, 0, width, height), buffer, srcWidth * srcHeight * 4, srcWidth * 4);
        }

        public WriteableBitmap GetWriteableBitmapSource()
        {
            return bitmap;
        }

        public void Dispose()
        {
            bitmap = null;
        }
    }
}
