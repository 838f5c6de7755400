// Stand-in for the SharpVectors SVG-to-WPF reader (not served): Read renders the SVG with the
// served Svg package and gives the picture as a WPF drawing of its natural size.
using System;
using System.Drawing.Imaging;
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using SharpVectors.Renderers.Wpf;
using Svg;

namespace SharpVectors.Renderers.Wpf
{
    public class WpfDrawingSettings
    {
        public bool TextAsGeometry { get; set; }
    }
}

namespace SharpVectors.Converters
{
    public class FileSvgReader : IDisposable
    {
        private readonly WpfDrawingSettings settings;

        public FileSvgReader(WpfDrawingSettings settings, bool isEmbedded = false)
        {
            this.settings = settings;
        }

        /// <summary>The SVG in the stream as a drawing, or null when it has no size.</summary>
        public DrawingGroup Read(Stream svgStream)
        {
            if (svgStream == null) throw new ArgumentNullException(nameof(svgStream));
            var document = SvgDocument.Open<SvgDocument>(svgStream);
            using (var bitmap = document.Draw())
            {
                if (bitmap == null || bitmap.Width == 0 || bitmap.Height == 0) return null;
                var png = new MemoryStream();
                bitmap.Save(png, ImageFormat.Png);
                png.Position = 0;
                var image = new BitmapImage();
                image.BeginInit();
                image.CacheOption = BitmapCacheOption.OnLoad;
                image.StreamSource = png;
                image.EndInit();
                image.Freeze();
                var group = new DrawingGroup();
                group.Children.Add(new ImageDrawing(image, new Rect(0, 0, bitmap.Width, bitmap.Height)));
                group.Freeze();
                return group;
            }
        }

        public void Dispose()
        {
        }
    }
}
