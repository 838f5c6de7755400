using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// Base of the filters: the pixels of bmp inside the rectangle are read, changed by Process
    /// and drawn back through graphics (limited to ApplyRegion when one is set, for the brush
    /// tools).
    /// </summary>
    [Serializable]
    internal abstract class AbstractFilter : AbstractFieldHolder, IFilter
    {
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        [NonSerialized]
        private DrawableContainer parent;

        protected AbstractFilter(DrawableContainer parent)
        {
            this.parent = parent;
        }

        public bool Invert { get; set; }

        public DrawableContainer Parent
        {
            get { return parent; }
            set { parent = value; }
        }

        public DrawableContainer GetParent()
        {
            return parent;
        }

        /// <summary>Only the brush filters set it.</summary>
        public Region ApplyRegion { get; set; }

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public void Apply(Graphics graphics, Bitmap bmp, Rectangle rect, RenderMode renderMode)
        {
            if (bmp == null)
            {
                return;
            }
            rect.Intersect(new Rectangle(Point.Empty, bmp.Size));
            if (rect.Width <= 0 || rect.Height <= 0)
            {
                return;
            }
            using (Bitmap area = ImageOperator.CloneArea(bmp, rect, PixelFormat.Format32bppArgb))
            {
                BitmapData data = area.LockBits(new Rectangle(Point.Empty, area.Size), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
                int[] pixels = new int[area.Width * area.Height];
                Marshal.Copy(data.Scan0, pixels, 0, pixels.Length);
                Process(pixels, area.Width, area.Height);
                Marshal.Copy(pixels, 0, data.Scan0, pixels.Length);
                area.UnlockBits(data);

                GraphicsState state = graphics.Save();
                if (ApplyRegion != null)
                {
                    graphics.SetClip(ApplyRegion, CombineMode.Intersect);
                }
                graphics.DrawImage(area, rect, new Rectangle(Point.Empty, area.Size), GraphicsUnit.Pixel);
                graphics.Restore(state);
            }
        }

        /// <summary>Changes the ARGB pixels of a width x height area, row by row.</summary>
        protected abstract void Process(int[] pixels, int width, int height);
    }

    /// <summary>
    /// Box blur: each pixel becomes the average of the square of BlurRadius around it.
    /// </summary>
    [Serializable]
    internal class BlurFilter : AbstractFilter
    {
        public BlurFilter(DrawableContainer parent) : base(parent)
        {
            BlurRadius = 3;
        }

        public int BlurRadius { get; set; }

        protected override void Process(int[] pixels, int width, int height)
        {
            int radius = Math.Max(1, BlurRadius);
            int[] source = (int[])pixels.Clone();
            for (int y = 0; y < height; y++)
            {
                for (int x = 0; x < width; x++)
                {
                    int a = 0, r = 0, g = 0, b = 0, count = 0;
                    for (int yy = Math.Max(0, y - radius); yy <= Math.Min(height - 1, y + radius); yy++)
                    {
                        for (int xx = Math.Max(0, x - radius); xx <= Math.Min(width - 1, x + radius); xx++)
                        {
                            int p = source[yy * width + xx];
                            a += (p >> 24) & 0xff; r += (p >> 16) & 0xff; g += (p >> 8) & 0xff; b += p & 0xff;
                            count++;
                        }
                    }
                    pixels[y * width + x] = (a / count << 24) | (r / count << 16) | (g / count << 8) | (b / count);
                }
            }
        }
    }

    /// <summary>
    /// Mosaic: each PixelSize square takes the average colour of its pixels.
    /// </summary>
    [Serializable]
    internal class PixelizationFilter : AbstractFilter
    {
        public PixelizationFilter(DrawableContainer parent) : base(parent)
        {
            PixelSize = 5;
        }

        public int PixelSize { get; set; }

        protected override void Process(int[] pixels, int width, int height)
        {
            int size = Math.Max(2, PixelSize);
            for (int top = 0; top < height; top += size)
            {
                for (int left = 0; left < width; left += size)
                {
                    int bottom = Math.Min(height, top + size), right = Math.Min(width, left + size);
                    long a = 0, r = 0, g = 0, b = 0, count = 0;
                    for (int y = top; y < bottom; y++)
                    {
                        for (int x = left; x < right; x++)
                        {
                            int p = pixels[y * width + x];
                            a += (p >> 24) & 0xff; r += (p >> 16) & 0xff; g += (p >> 8) & 0xff; b += p & 0xff;
                            count++;
                        }
                    }
                    int average = (int)((a / count << 24) | (r / count << 16) | (g / count << 8) | (b / count));
                    for (int y = top; y < bottom; y++)
                    {
                        for (int x = left; x < right; x++)
                        {
                            pixels[y * width + x] = average;
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Marker: each colour channel is kept at most at the highlight colour's, so light areas take
    /// the colour and dark text stays dark.
    /// </summary>
    [Serializable]
    internal class HighlightFilter : AbstractFilter
    {
        public HighlightFilter(DrawableContainer parent) : base(parent)
        {
            HightlightColor = Color.Yellow;
        }

        public Color HightlightColor { get; set; }

        protected override void Process(int[] pixels, int width, int height)
        {
            Color c = HightlightColor;
            for (int i = 0; i < pixels.Length; i++)
            {
                int p = pixels[i];
                pixels[i] = (p & unchecked((int)0xff000000))
                    | (Math.Min((p >> 16) & 0xff, c.R) << 16)
                    | (Math.Min((p >> 8) & 0xff, c.G) << 8)
                    | Math.Min(p & 0xff, c.B);
            }
        }
    }
}

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>The brush mosaic: pixelates only inside ApplyRegion.</summary>
    [Serializable]
    internal class BrushPixelateFilter : PixelizationFilter
    {
        public BrushPixelateFilter(DrawableContainer parent) : base(parent)
        {
        }
    }
}

namespace Zenvitor.Utils.ScreenshotLight.Drawing.Filters
{
    /// <summary>The brush tools' filters: the same effects, painted only inside ApplyRegion.</summary>
    [Serializable]
    internal class BrushBlurFilter : BlurFilter
    {
        public BrushBlurFilter(DrawableContainer parent) : base(parent)
        {
        }
    }

    [Serializable]
    internal class BrushHighlightFilter : HighlightFilter
    {
        public BrushHighlightFilter(DrawableContainer parent) : base(parent)
        {
        }
    }
}
