/*
 * Turns a value into an ImageSource. The value can be an existing ImageSource, a Uri or path
 * string, or raw content. SVG and XAML are rendered as vectors, and the base
 * ImageSourceConverter's bitmap conversion serves as the fallback. ConvertFrom reads the file
 * extension to decide whether the input is SVG, XAML or unknown, resolves local files against
 * several locations, may swap an SVG pack resource for a bundled PNG, and reads pack resources
 * into bytes before calling GetSvg. GetSvg copies the source into a MemoryStream and tries
 * GetSvgFromSvg and GetSvgFromXaml in the order the type hint sets; both return frozen
 * DrawingImages. onlySvg turns off the bitmap fallback, and adjustDPI passes bitmap results
 * through AdjustDPI.
 */
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Baml2006;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Resources;
using System.Windows.Threading;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using Zenvitor.LightEditorPro.DependencyProperties;
using Zenvitor.LightEditorPro.Infrastructure.Extension;
using Zenvitor.Infrastructure.Extension;
using SharpVectors.Converters;
using SharpVectors.Renderers.Wpf;

namespace Zenvitor.LightEditorPro.Converters.Types
{
    class SvgImageSourceConverter : System.Windows.Media.ImageSourceConverter
    {
        /// <summary>
        /// The limit applies only when GetSvg reads a file found on disk; a larger file yields no
        /// vector image, though ConvertFrom may still fall back to a bitmap.
        /// </summary>
        private const long MaxSvgFileSize = 20 * 1024 * 1024;
        /// <summary>
        /// The cache is static, so all converter instances share it regardless of their onlySvg and
        /// adjustDPI flags. Keys are the caller's original value, compared by that value's own
        /// equality, and only DrawingImages from GetSvg are stored.
        /// </summary>
        private static readonly ConcurrentDictionary<object, ImageSource> SvgCache = new ConcurrentDictionary<object, ImageSource>();
        private readonly bool _onlySvg;
        private readonly bool _adjustDPI;
        public SvgImageSourceConverter(bool onlySvg = false, bool adjustDPI = false)
        {
            _onlySvg = onlySvg;
            _adjustDPI = adjustDPI;
        }
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            if (value == null)
                return null;
            // An ImageSource is returned untouched and is not cached.
            if (value is ImageSource imgSource)
                return imgSource;
            if (SvgCache.TryGetValue(value, out imgSource) && imgSource != null)
                return imgSource;

            bool? isSvg = null; FileInfo info = null;
            // Only a Uri or a non-empty string gets extension-based type detection and file
            // lookup. Byte arrays, streams and other values reach the later stages with isSvg and
            // info both null.
            if (value is Uri || !string.IsNullOrEmpty(value as string))
            {
                var uri = value as Uri ?? new Uri(Convert.ToString(value), UriKind.RelativeOrAbsolute);
                // For file URIs, three locations are tried in turn: the local path as given, the
                // same path with forward slashes turned to backslashes, and the path under
                // App.RootDir. Leading backslashes are trimmed before combining because
                // Path.Combine drops its first argument when the second is rooted; for example,
                // "\icons\a.svg" becomes RootDir\icons\a.svg.
                if (uri.IsAbsoluteUri && uri.IsFile)
                {
                    var localPath = uri.LocalPath;
                    info = new FileInfo(localPath);
                    if (!info.Exists)
                        info = new FileInfo(localPath.Replace('/', '\\'));
                    if (!info.Exists)
                        info = new FileInfo(global::System.IO.Path.Combine(App.RootDir, localPath.Replace('/', '\\').TrimStart('\\')));
                    // When no candidate file exists, vector rendering is never tried. The base
                    // bitmap conversion is returned instead, or null if onlySvg is set or that
                    // conversion throws.
                    if (!info.Exists)
                    {
                        try
                        {
                            if (_onlySvg)
                                return null;
                            var img = base.ConvertFrom(context, culture, value);
                            // With adjustDPI set, a BitmapSource result is replaced by AdjustDPI's
                            // output unless that output is null; any other result is returned as
                            // converted. The same pattern repeats in the fallbacks below.
                            object sm = _adjustDPI && img is BitmapSource bmpSource ? bmpSource.AdjustDPI() : null;
                            if (sm == null)
                                sm = img;
                            return sm;
                        }
                        catch
                        {
                            return null;
                        }
                    }
                    // Only .svg and .xaml set the type hint, matched case-insensitively; any other
                    // extension leaves isSvg null, which later means the bitmap conversion is
                    // tried first.
                    switch (Path.GetExtension(info.FullName)?.ToLowerInvariant())
                    {
                        case ".svg":
                            isSvg = true;
                            break;
                        case ".xaml":
                            isSvg = false;
                            break;
                    }
                }
                else
                {
                    switch (Path.GetExtension(uri.LocalPath)?.ToLowerInvariant())
                    {
                        case ".svg":
                            isSvg = true;
                            break;
                        case ".xaml":
                            isSvg = false;
                            break;
                    }
                }
            }
            byte[] content = null;
            var uri2 = value as Uri;
            // For SVG input, a pre-rendered PNG resource is preferred. Every "svg" in the URI or
            // string becomes "png", then the pack prefix is removed and the result lowercased; for
            // example, ".../component/Images/Close.svg" becomes "images/close.png", which must be
            // listed in App.PngSourcePaths. If it is listed, that resource is returned as an
            // uncached BitmapImage, even when onlySvg is set; any failure falls through to vector
            // rendering.
            if (isSvg == true)
            {
                try
                {
                    var scrPath = "";
                    var kind = UriKind.RelativeOrAbsolute;
                    if (uri2 != null && uri2.AbsolutePath.Contains(".svg"))
                    {
                        scrPath = uri2.AbsoluteUri.Replace("svg", "png");
                        kind = UriKind.Absolute;
                    }
                    else if (value?.ToString().Contains(".svg") == true)
                    {
                        scrPath = value.ToString().Replace("svg", "png");
                        kind = UriKind.Absolute;
                    }
                    var pngSourcePath = scrPath.Replace("pack://application:,,,/Zenvitor.LightEditorPro;component/", "").ToLower();
                    if (!string.IsNullOrWhiteSpace(scrPath) && App.PngSourcePaths.Contains(pngSourcePath))
                    {
                        try
                        {
                            var rs = System.Windows.Application.GetResourceStream(new Uri(scrPath, kind)).Stream;
                            if (rs != null)
                            {
                                var img = new BitmapImage();
                                img.BeginInit();
                                img.StreamSource = rs;
                                img.EndInit();
                                return img;
                            }
                        }
                        catch
                        {
                        }
                    }
                }
                catch
                {
                }
            }

            // Pack resources are read into a byte array once so that every later step works on
            // those bytes; if reading fails, content stays null and the original value is passed
            // on instead.
            if (uri2 != null && uri2.IsAbsoluteUri && string.Equals(uri2.Scheme, "pack", StringComparison.OrdinalIgnoreCase))
                try
                {
                    content = System.Windows.Application.GetResourceStream(uri2)?.Stream?.ToBytes();
                }
                catch
                {
                }
            // With an unknown type, the bitmap conversion is tried first unless onlySvg is set;
            // GetSvg tries SVG then XAML only if that conversion throws or is turned off.
            if (isSvg == null)
            {
                if (!_onlySvg)
                    try
                    {
                        var img = base.ConvertFrom(context, culture, content ?? value);
                        object sm = _adjustDPI && img is BitmapSource bmpSource ? bmpSource.AdjustDPI() : null;
                        if (sm == null)
                            sm = img;
                        return sm;
                    }
                    catch
                    {
                    }
                var src = GetSvg(content ?? value, info);
                if (src != null)
                {
                    SvgCache[value] = src;
                    return src;
                }
                return null;
            }
            else
            {
                // With a known SVG or XAML type, vector rendering comes first, with the isSvg hint
                // choosing which parser runs first, and the bitmap conversion is the fallback.
                var src = GetSvg(content ?? value, info, isSvg);
                if (src != null)
                {
                    SvgCache[value] = src;
                    return src;
                }
                if (!_onlySvg)
                    try
                    {
                        var img = base.ConvertFrom(context, culture, content ?? value);
                        object sm = _adjustDPI && img is BitmapSource bmpSource ? bmpSource.AdjustDPI() : null;
                        if (sm == null)
                            sm = img;
                        return sm;
                    }
                    catch
                    {
                    }
                return null;
            }
        }

        /// <summary>
        /// Uses the first available source: an existing file from info, then a Uri or string
        /// resolved through Application.GetResourceStream, then a byte array or Stream. Each source
        /// is copied into a MemoryStream that this method owns and disposes, so the parsers can
        /// rewind it freely and the caller's stream is not disposed here. Any exception, or no
        /// usable source, gives null.
        /// </summary>
        private static ImageSource GetSvg(object value, FileInfo info = null, bool? isSvgOrXaml = null)
        {
            try
            {
                Stream clone = null;
                // File.Exists returns false for a null path, so a missing info skips this branch.
                if (File.Exists(info?.FullName))
                {
                    try
                    {
                        using (var fs = info.OpenRead())
                        {
                            if (fs.Length > MaxSvgFileSize)
                                return null;
                            clone = new MemoryStream();
                            fs.CopyTo(clone);
                        }
                    }
                    catch
                    {
                    }
                }
                else if (value is Uri || !string.IsNullOrEmpty(value as string))
                {
                    var uri = value as Uri ?? new Uri(Convert.ToString(value), UriKind.RelativeOrAbsolute);
                    var rsi = System.Windows.Application.GetResourceStream(uri);
                    if (rsi != null)
                    {
                        clone = new MemoryStream();
                        rsi.Stream.CopyTo(clone);
                    }
                }
                else if (value is byte[])
                    clone = new MemoryStream((byte[])value);
                else if (value is Stream)
                {
                    clone = new MemoryStream();
                    ((Stream)value).CopyTo(clone);
                }
                if (clone != null)
                {
                    // A hint of false runs the XAML parser first; null or true runs the SVG parser
                    // first. Both parsers rewind the same copy to position 0, so the second
                    // attempt reads from the start.
                    using (clone)
                        if (isSvgOrXaml != false)
                            return GetSvgFromSvg(clone) ?? GetSvgFromXaml(clone);
                        else
                            return GetSvgFromXaml(clone) ?? GetSvgFromSvg(clone);
                }
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Works in two phases. First it parses the XML only to check that the root element is svg
        /// and to read its declared size from width and height, or from viewBox when those are not
        /// both positive. Then it renders the stream with SharpVectors and draws the result over a
        /// transparent rectangle of that size, so space the SVG declares around its content stays
        /// inside the image's bounds.
        /// </summary>
        private static DrawingImage GetSvgFromSvg(Stream stream)
        {
            var size = Rect.Empty;
            var isClone = false;
            try
            {
                XDocument document = null;
                try
                {
                    stream.Position = 0;
                    // DTDs are parsed, but with XmlResolver set to null no external DTDs or
                    // entities are fetched, and entity expansion is capped at 10,000,000
                    // characters.
                    var safeSettings = new XmlReaderSettings
                    {
                        IgnoreWhitespace = true,
                        DtdProcessing = DtdProcessing.Parse,
                        MaxCharactersFromEntities = 10000000,
                        XmlResolver = null
                    };
                    using (var safeReader = XmlReader.Create(stream, safeSettings))
                        document = XDocument.Load(safeReader);
                }
                catch
                {
                    // If the raw stream fails to parse, it is reread as text in the system default
                    // encoding. The stream variable is then replaced by a new UTF-8 MemoryStream
                    // built from that reader, and isClone marks it as owned by this method so it
                    // is disposed on the failure paths.
                    try
                    {
                        stream.Position = 0;
                        using (var sr = new StreamReader(stream, Encoding.Default))
                        {
                            var settings = new XmlReaderSettings
                            {
                                IgnoreWhitespace = true,
                                DtdProcessing = DtdProcessing.Parse,
                                MaxCharactersFromEntities = 10000000,
                                XmlResolver = null
                            };
                            using (var reader = XmlReader.Create(sr, settings))
                                document = XDocument.Load(reader);
                            stream.Position = 0;
                            stream = new MemoryStream(Encoding.UTF8.GetBytes(sr.ReadToEnd()));
                            isClone = true;
                        }
                    }
                    catch
                    {
                    }
                }
                // XDocument.Elements() yields only the root, so this checks that the root's local
                // name is svg, ignoring namespace and case; a document that failed to load gives
                // null here.
                var element = document?.Elements().FirstOrDefault(v => string.Equals(v.Name.LocalName, "svg", StringComparison.OrdinalIgnoreCase));
                if (element != null)
                {
                    var width = Convert.ToDouble(element.Attribute("width")?.Value);
                    var height = Convert.ToDouble(element.Attribute("height")?.Value);
                    if (width > 0 && height > 0)
                        size = new Rect(new Size(width, height));
                    else
                    {
                        var viewBox = element.Attribute("viewBox")?.Value;
                        if (viewBox != null)
                            size = new RectConverter().ConvertFrom(viewBox) is Rect rect ? rect : Rect.Empty;
                    }
                }
                else
                {
                    // A root other than svg returns null so that GetSvg can move on to the XAML
                    // parser.
                    if (isClone)
                        stream?.Dispose();
                    return null;
                }
            }
            catch
            {
            }
            try
            {
                // TextAsGeometry renders SVG text as path geometry rather than as text runs.
                var settings = new WpfDrawingSettings { TextAsGeometry = true };
                using (var reader = new FileSvgReader(settings, false))
                {
                    stream.Position = 0;
                    var sample = reader.Read(stream);

                    var sampleBounds = sample?.Bounds ?? Rect.Empty;
                    if (sampleBounds.IsEmpty == false)
                    {
                        var gVisual = new DrawingVisual();
                        using (var dc = gVisual.RenderOpen())
                        {
                            dc.DrawRectangle(Brushes.Transparent, null, size);
                            dc.DrawRectangle(new DrawingBrush(sample), null, sampleBounds);
                        }

                        var drawing = gVisual.Drawing;
                        if (drawing != null)
                        {
                            // Freezing makes the drawing and the image immutable and usable from
                            // any thread, which matters because the static cache shares them
                            // across all converters.
                            if (drawing.CanFreeze)
                                drawing.Freeze();

                            var drawingImage = new DrawingImage(drawing);
                            if (drawingImage.CanFreeze)
                                drawingImage.Freeze();
                            return drawingImage;
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            // Only a stream this method created is disposed here; the stream it was given belongs
            // to GetSvg.
            if (isClone)
                stream?.Dispose();
            return null;
        }

        /// <summary>
        /// Loads the stream as a WPF element, first as compiled BAML and then as plain XAML text.
        /// It lays the element out at its natural size and captures it through a VisualBrush into a
        /// frozen DrawingImage. Creating and measuring WPF elements has to happen on the dispatcher
        /// thread, so the work is handed to Application.Current.SafeInvoke at Background priority;
        /// any failure inside gives null.
        /// </summary>
        private static DrawingImage GetSvgFromXaml(Stream stream)
        {
            return Application.Current.SafeInvoke(() =>
            {
                FrameworkElement uiElement = null;
                try
                {
                    stream.Position = 0;
                    using (var reader = new Baml2006Reader(stream))
                        uiElement = XamlReader.Load(reader) as FrameworkElement;
                }
                catch
                {
                    try
                    {
                        stream.Position = 0;
                        uiElement = XamlReader.Load(stream) as FrameworkElement;
                    }
                    catch
                    {
                    }
                }
                if (uiElement != null)
                {
                    try
                    {
                        uiElement.SnapsToDevicePixels = true;
                        uiElement.IsHitTestVisible = false;
                        // Measuring against infinite space and then arranging at the desired size
                        // lays the element out at its natural size before its descendant bounds
                        // are read.
                        uiElement.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
                        uiElement.Arrange(new Rect(uiElement.DesiredSize));
                        var bounds = VisualTreeHelper.GetDescendantBounds(uiElement);
                        if (!bounds.IsEmpty)
                        {
                            var gVisual = new DrawingVisual();
                            using (var dc = gVisual.RenderOpen())
                                dc.DrawRectangle(new VisualBrush(uiElement), null, bounds);
                            var drawing = gVisual.Drawing;
                            if (drawing != null)
                            {
                                if (drawing.CanFreeze)
                                    drawing.Freeze();
                                var drawingImage = new DrawingImage(drawing);
                                if (drawingImage.CanFreeze)
                                    drawingImage.Freeze();
                                return drawingImage;
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                return null;
            }, CancellationToken.None, DispatcherPriority.Background);
        }
    }
}
