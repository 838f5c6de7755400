using System;
using System.Windows.Interop;

namespace Zenvitor.ScreenRecorderPro3.Components
{
    /// <summary>
    /// The native engine's Direct3D surface for its YUV frames (a renderer, not here: a plain
    /// stand-in). YuvSupport is false, so the file list draws the frames through
    /// WriteableBitmapSource; the other views keep the frame size and show no picture.
    /// </summary>
    public class FFMpegImageSource : D3DImage, IDisposable
    {
        /// <summary>Whether frames can be rendered as YUV on the GPU.</summary>
        public static bool YuvSupport => false;

        public int YWidth { get; private set; }
        public int YHeight { get; private set; }

        public void SetupSurface(int width, int height)
        {
            YWidth = width;
            YHeight = height;
        }

        public void Render(IntPtr frame)
        {
        }

        public void Dispose()
        {
        }
    }
}
