/*
 * Detects the process's screen DPI and scales WinForms values and images to it. The scale and DPI
 * properties fill themselves lazily: the first read calls RefreshDpi, which first makes the
 * process DPI aware through SetDpiAware and then queries the DPI. The query tries the monitor's
 * effective DPI, then the window's Graphics DPI, then the device caps, and divides the result by
 * 96 to get the scale. The point, size, padding and value helpers multiply by ScaleX or ScaleY
 * only when Scaled is true. Scaled and faded images are cached by source image plus target size or
 * alpha.
 */
using System;
using System.Collections.Concurrent;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Point = System.Drawing.Point;
using Size = System.Drawing.Size;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    internal static class DpiEx
    {
        public const float DefaultDpiX = 96.0f;
        public const float DefaultDpiY = 96.0f;

        public static readonly PointF DefaultDpi = new PointF(DefaultDpiX, DefaultDpiY);

        /// <summary>
        /// Keyed by the source Image instance and its target size, so each distinct size of one
        /// image is built once and then reused.
        /// </summary>
        private static readonly ConcurrentDictionary<Tuple<Image, Size>, Image> ScaledImageCache = new ConcurrentDictionary<Tuple<Image, Size>, Image>();
        private static readonly ConcurrentDictionary<Tuple<Image, byte>, Image> AlphaImageCache = new ConcurrentDictionary<Tuple<Image, byte>, Image>();

        /// <summary>
        /// Set at the start of SetDpiAware and cleared only when the legacy awareness call throws,
        /// so the next RefreshDpi tries again.
        /// </summary>
        private static bool _initialized;

        private static float? _dpiX;
        private static float? _dpiY;
        private static float? _scaleX;
        private static float? _scaleY;

        /// <summary>
        /// True when either axis differs from 1 within the MathExt.ApproxEquals tolerance; reading
        /// it can trigger the first RefreshDpi.
        /// </summary>
        public static bool Scaled => !MathExt.ApproxEquals(ScaleX, 1f) || !MathExt.ApproxEquals(ScaleY, 1f);

        public static float ScaleX {
            get {
                // A first read refreshes all four cached values at once, so the other properties
                // do not query again.
                if (!_scaleX.HasValue) RefreshDpi();

                return _scaleX ?? 1.0F;
            }
            private set => _scaleX = value;
        }

        public static float ScaleY {
            get {
                if (!_scaleY.HasValue) RefreshDpi();

                return _scaleY ?? 1.0F;
            }
            private set => _scaleY = value;
        }

        public static float DpiX {
            get {
                if (!_dpiX.HasValue) RefreshDpi();

                return _dpiX ?? DefaultDpiX;
            }
            private set => _dpiX = value;
        }

        public static float DpiY {
            get {
                if (!_dpiY.HasValue) RefreshDpi();

                return _dpiY ?? DefaultDpiY;
            }
            private set => _dpiY = value;
        }

        /// <summary>
        /// False at 1x and at exactly 2x on both axes, because the 2x image set already fits that
        /// density; at 1.5x it is true.
        /// </summary>
        public static bool ShouldScaleImage => Scaled && (!MathExt.ApproxEquals(ScaleX, 2f) || !MathExt.ApproxEquals(ScaleY, 2f));

        /// <summary>
        /// On Windows 6.2 and later it asks GetProcessDpiAwareness about the current process
        /// (IntPtr.Zero). If that throws, IsProcessDPIAware can only say system aware or not. Any
        /// other platform reports unaware.
        /// </summary>
        public static NativeMethods.ProcessDpiAwareness GetDpiAware()
        {
            var os = Environment.OSVersion;

            if (os.Platform == PlatformID.Win32NT && os.Version.Major >= 6) {
                if ((os.Version.Major == 6 && os.Version.Minor >= 2) || os.Version.Major > 6) {
                    try {
                        NativeMethods.GetProcessDpiAwareness(IntPtr.Zero, out var dpiAware);

                        return dpiAware;
                    }
                    catch { }
                }

                try {
                    if (NativeMethods.IsProcessDPIAware()) return NativeMethods.ProcessDpiAwareness.Process_System_DPI_Aware;
                }
                catch { }
            }

            return NativeMethods.ProcessDpiAwareness.Process_DPI_Unaware;
        }

        public static void SetDpiAware()
        {
            _initialized = true;

            var os = Environment.OSVersion;

            if (os.Platform == PlatformID.Win32NT && os.Version.Major >= 6) {
                var needSetFlag = true;

                if ((os.Version.Major == 6 && os.Version.Minor >= 2) || os.Version.Major > 6) {
                    try {
                        NativeMethods.GetProcessDpiAwareness(IntPtr.Zero, out var dpiAware);

                        // Only an unaware process is promoted to system aware. A process that is
                        // already aware keeps its level, and needSetFlag stays true, so the legacy
                        // check below still runs.
                        if (dpiAware == NativeMethods.ProcessDpiAwareness.Process_DPI_Unaware) {
                            NativeMethods.SetProcessDpiAwareness(NativeMethods.ProcessDpiAwareness.Process_System_DPI_Aware);

                            needSetFlag = false;
                        }
                    }
                    catch { }
                }

                if (!needSetFlag) return;

                try {
                    // Legacy path for systems where the Shcore API is absent or threw: it sets
                    // awareness only if it is not already set.
                    if (!NativeMethods.IsProcessDPIAware()) NativeMethods.SetProcessDPIAware();
                }
                catch (Exception) {
                    _initialized = false;
                }
            }
        }

        public static void RefreshDpi()
        {
            // The only overload that stores results in the static properties; the control and
            // handle overloads just return values.
            RefreshDpi(IntPtr.Zero, out PointF dpi, out PointF scale);

            DpiX = dpi.X;
            DpiY = dpi.Y;
            ScaleX = scale.X;
            ScaleY = scale.Y;
        }

        public static void RefreshDpi(Control control, out float scaleX, out float scaleY)
        {
            RefreshDpi(control, out PointF dpi, out PointF scale);

            scaleX = scale.X;
            scaleY = scale.Y;
        }

        public static void RefreshDpi(this IntPtr handle, out float scaleX, out float scaleY)
        {
            RefreshDpi(handle, out PointF dpi, out PointF scale);

            scaleX = scale.X;
            scaleY = scale.Y;
        }

        public static void RefreshDpi(Control control, out PointF dpi, out PointF scale)
        {
            if (control == null) {
                RefreshDpi(IntPtr.Zero, out dpi, out scale);

                return;
            }

            // Runs on the control's UI thread through InvokeIfRequired and prefers the containing
            // form's handle. The anonymous result is read back dynamically; a null result falls
            // back to 96 DPI and a scale of 1.
            dynamic result = control.InvokeIfRequired(new Func<Control, object>(c => {
                RefreshDpi((c.FindForm() ?? c).Handle, out PointF d, out PointF s);

                return new {Dpi = d, Scale = s};
            }), new object[] {control});

            dpi = result != null ? result.Dpi : new PointF(DefaultDpiX, DefaultDpiY);
            scale = result != null ? result.Scale : new PointF(1, 1);
        }

        /// <summary>
        /// Synchronized locks on the type, so awareness setup and DPI queries from several threads
        /// run one at a time.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void RefreshDpi(this IntPtr handle, out PointF dpi, out PointF scale)
        {
            if (!_initialized) SetDpiAware();

            dpi = new PointF(DefaultDpiX, DefaultDpiY);

            try {
                // The fallbacks run in order of precision, and each returns false on failure so
                // the next one is tried. If all fail, dpi keeps the default of 96.
                if (!handle.GetMonitorDpi(ref dpi) && !handle.GetWindowDpi(ref dpi)) handle.GetSystemDpi(ref dpi);
            }
            catch { }
            finally {
                // Computed in finally, so scale is assigned even if a query throws; for example,
                // 144 DPI gives 144 / 96 = 1.5.
                scale = new PointF(dpi.X / DefaultDpiX, dpi.Y / DefaultDpiY);
            }
        }

        /// <summary>
        /// Attempted only on Windows 6.2 or later and only when Shcore.dll is found in the system
        /// folder or the working directory; otherwise it returns false so the caller falls back.
        /// </summary>
        public static bool GetMonitorDpi(this IntPtr handle, ref PointF dpi)
        {
            var os = Environment.OSVersion;

            if (os.Platform == PlatformID.Win32NT) {
                if ((os.Version.Major == 6 && os.Version.Minor >= 2) || os.Version.Major > 6) {
                    try {
                        var shCoreFile = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "Shcore.dll");

                        if (System.IO.File.Exists(shCoreFile) || System.IO.File.Exists("Shcore.dll")) {
                            var monitor = NativeMethods.MonitorFromWindow(handle, 2);

                            NativeMethods.GetDpiForMonitor(monitor, NativeMethods.MonitorDpiType.MDT_EFFECTIVE_DPI, out var dpiX, out var dpiY);

                            dpi = new PointF(dpiX, dpiY);

                            return true;
                        }
                    }
                    catch { }
                }
            }

            return false;
        }

        public static bool GetWindowDpi(this IntPtr handle, ref PointF dpi)
        {
            try {
                // The Graphics is disposed by the using block even on the successful return.
                using (var gr = Graphics.FromHwnd(handle)) {
                    dpi = new PointF(gr.DpiX, gr.DpiY);

                    return true;
                }
            }
            catch { }

            return false;
        }

        public static bool GetSystemDpi(this IntPtr handle, ref PointF dpi)
        {
            try {
                // A zero DC gives false without reading caps; a valid DC is released in finally
                // after both GetDeviceCaps calls.
                var memDc = NativeMethods.GetDC(handle);

                if (memDc != IntPtr.Zero) {
                    try {
                        dpi = new PointF(
                            NativeMethods.GetDeviceCaps(memDc, NativeMethods.DeviceCap.LOGPIXELSX),
                            NativeMethods.GetDeviceCaps(memDc, NativeMethods.DeviceCap.LOGPIXELSY)
                        );

                        return true;
                    }
                    finally {
                        NativeMethods.ReleaseDC(IntPtr.Zero, memDc);
                    }
                }
            }
            catch { }

            return false;
        }

        public enum ScaleXY { X, Y }

        public static int GetScaledValue(this int val, ScaleXY scaleXY = ScaleXY.X)
        {
            // Convert.ToInt32 rounds half to even, so 10 at scale 1.25 gives 12.5 and then 12, not
            // 13.
            return Convert.ToInt32(GetScaledValue((float) val, scaleXY));
        }

        public static float GetScaledValue(this float val, ScaleXY scaleXY = ScaleXY.X)
        {
            if (!Scaled) return val;

            // Uses ScaleX unless ScaleXY.Y is passed; when unscaled, the value comes back
            // unchanged.
            return val * (scaleXY == ScaleXY.X ? ScaleX : ScaleY);
        }

        public static Point GetScaledPoint(this Point pt)
        {
            return GetScaledPoint(pt.X, pt.Y);
        }

        public static Point GetScaledPoint(this int x, int y)
        {
            if (!Scaled) return new Point(x, y);

            // X uses ScaleX and Y uses ScaleY, so (10, 20) at 1.5 gives (15, 30).
            return new Point(Convert.ToInt32(x * ScaleX), Convert.ToInt32(y * ScaleY));
        }

        public static PointF GetScaledPoint(PointF pt)
        {
            return GetScaledPoint(pt.X, pt.Y);
        }

        public static PointF GetScaledPoint(float x, float y)
        {
            if (!Scaled) return new PointF(x, y);

            return new PointF(x * ScaleX, y * ScaleY);
        }

        public static Size GetScaledSize(this Size size)
        {
            return GetScaledSize(size.Width, size.Height);
        }

        public static Size GetScaledSize(this int width, int height)
        {
            if (!Scaled) return new Size(width, height);

            // Each dimension is rounded separately with half-to-even rounding.
            return new Size(Convert.ToInt32(width * ScaleX), Convert.ToInt32(height * ScaleY));
        }

        public static SizeF GetScaledSize(SizeF size)
        {
            return GetScaledSize(size.Width, size.Height);
        }

        public static SizeF GetScaledSize(this float width, float height)
        {
            if (!Scaled) return new SizeF(width, height);

            return new SizeF(width * ScaleX, height * ScaleY);
        }

        public static Padding GetScaledPadding(this Padding padding)
        {
            if (!Scaled) return padding;

            // Horizontal edges (Left, Right) use ScaleX and vertical edges (Top, Bottom) use
            // ScaleY.
            return new Padding(Convert.ToInt32(padding.Left * ScaleX), Convert.ToInt32(padding.Top * ScaleY),
                Convert.ToInt32(padding.Right * ScaleX), Convert.ToInt32(padding.Bottom * ScaleY));
        }

        public static Padding GetScaledPadding(float left, float top, float right, float bottom)
        {
            // The floats are rounded to int before scaling, so fractional inputs lose precision
            // first; 2.5 becomes 2.
            return GetScaledPadding(Convert.ToInt32(left), Convert.ToInt32(top), Convert.ToInt32(right),
                Convert.ToInt32(bottom));
        }

        public static Padding GetScaledPadding(this int left, int top, int right, int bottom)
        {
            return GetScaledPadding(new Padding(left, top, right, bottom));
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static Image GetScaledImage(this Image image, bool force = false)
        {
            // Unscaled (1x), images pass through unchanged: Images loads its normal set then. When
            // scaled, the 2x set is scaled by half the factor (unchanged at exactly 2x). With force
            // set, the image is treated as drawn for 1x and scaled by the full factor instead.
            if (image == null || !force && !ShouldScaleImage) return image;

            var factor = force ? 1.0F : 2.0F;

            if (MathExt.ApproxEquals(factor, ScaleX) && MathExt.ApproxEquals(factor, ScaleY))
                return image;
            // For example, a 32x32 image at scale 1.5 with factor 2 becomes 24x24; Size.Ceiling
            // rounds any fraction up so the result is never smaller.
            var size = Size.Ceiling(new SizeF(image.Width * ScaleX / factor, image.Height * ScaleY / factor));

            // Repeated calls with the same image and size return the same cached Image object. The
            // image is resized with Zoom layout and high-quality bicubic interpolation.
            return ScaledImageCache.GetOrAdd(new Tuple<Image, Size>(image, size), tuple => tuple.Item1.ScaleImage(tuple.Item2, ImageLayout.Zoom, InterpolationMode.HighQualityBicubic));
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static Image GetAlphaImage(this Image image, byte alpha)
        {
            if (image == null) return null;

            // Cached per image instance and alpha value, so each fade level of an image is built
            // once.
            return AlphaImageCache.GetOrAdd(new Tuple<Image, byte>(image, alpha), tuple => tuple.Item1.AlphaImage(tuple.Item2));
        }

        /// <summary>
        /// Returns pixels per unit on each axis from the current DPI. Display uses 1/75 inch,
        /// Document 1/300 inch, and Point 1/72 inch, so a Point at 96 DPI is about 1.333 pixels.
        /// Pixel, World and any other unit map to 1.
        /// </summary>
        public static PointF UnitToPixelFactors(this GraphicsUnit graphicsUnit)
        {
            switch (graphicsUnit)
            {
                case GraphicsUnit.Display:
                    return new PointF(DpiEx.DpiX / 75F, DpiEx.DpiY / 75F);
                case GraphicsUnit.Document:
                    return new PointF(DpiEx.DpiX / 300F, DpiEx.DpiY / 300F);
                case GraphicsUnit.Inch:
                    return new PointF(DpiEx.DpiX / 01, DpiEx.DpiY / 01F);
                case GraphicsUnit.Millimeter:
                    return new PointF(DpiEx.DpiX / 25.4F, DpiEx.DpiY / 25.4F);
                case GraphicsUnit.Point:
                    return new PointF(DpiEx.DpiX / 72F, DpiEx.DpiY / 72F);
                default:
                    return new PointF(1F, 1F);
            }
        }
    }
}
