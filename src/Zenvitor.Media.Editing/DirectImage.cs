using System;
using System.Windows;
using System.Windows.Interop;

namespace Zenvitor.Media.Editing
{
    /// <summary>
    /// Shows the Direct3D9 surfaces the engine renders. SizeChanged passes the new pixel Size.
    /// </summary>
    public class DirectImage : D3DImage
    {
        public event Action<object> SizeChanged;

        /// <summary>
        /// Called from the engine's thread; the surface is set on this image's dispatcher.
        /// </summary>
        public void RenderSurface(IntPtr surface)
        {
            this.Dispatcher.Invoke(() =>
            {
                try
                {
                    int width = this.PixelWidth;
                    int height = this.PixelHeight;
                    this.Lock();
                    this.SetBackBuffer(D3DResourceType.IDirect3DSurface9, surface);
                    if (this.PixelWidth > 0 && this.PixelHeight > 0)
                    {
                        this.AddDirtyRect(new Int32Rect(0, 0, this.PixelWidth, this.PixelHeight));
                    }
                    this.Unlock();
                    if (width != this.PixelWidth || height != this.PixelHeight)
                    {
                        this.SizeChanged?.Invoke(new Size(this.PixelWidth, this.PixelHeight));
                    }
                }
                catch (Exception ex)
                {
                    Log.Error("RenderSurface " + ex.Message);
                }
            });
        }
    }
}
