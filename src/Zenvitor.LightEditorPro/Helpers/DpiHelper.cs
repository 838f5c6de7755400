/*
 * Reads the screen DPI once, in the static constructor, and turns WinForms and GDI+ layout values
 * into scaled ones relative to 96 DPI. The constructor first makes the process DPI-aware and only
 * then queries the screen's device context, storing the horizontal and vertical factors that every
 * later call reads. Each GetScaled method returns its input unchanged unless Scaled is set;
 * otherwise horizontal components (X, left, right, width) take the X factor and vertical ones the
 * Y factor, and integer results are truncated. All of this state is static and is not recomputed
 * after startup.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace Zenvitor.LightEditorPro.Helpers
{
    public class DpiHelper
    {
        /// <summary>
        /// Win32 GetDeviceCaps indexes for the screen's logical pixels per inch, horizontal here
        /// and vertical below.
        /// </summary>
        private const int LOGPIXELSX = 88;
        private const int LOGPIXELSY = 90;
        /// <summary>
        /// 96 DPI is the baseline for every factor; these defaults, and factors of 1, stay in place
        /// when GetDC fails.
        /// </summary>
        private static float dpiX = 96;
        private static float dpiY = 96;
        /// <summary>
        /// Set once SetDpiAware has run, so later calls return at once and SetProcessDPIAware is
        /// issued at most once from here.
        /// </summary>
        private static bool dpiAware = false;
        private static float dpiScaleFactorX = 1;
        private static float dpiScaleFactorY = 1;

        /// <summary>
        /// Set only by GetSystemDpi, and true only when horizontal DPI is above 96; a 96 DPI
        /// screen, a lower one or a failed query leaves every GetScaled method returning its input
        /// as is.
        /// </summary>
        public static bool Scaled { get; private set; }

        [DllImport("user32.dll", SetLastError = true)]
        private static extern bool SetProcessDPIAware();
        [DllImport("user32.dll", SetLastError = true)]
        private static extern IntPtr GetDC(IntPtr ptr);
        [DllImport("user32.dll")]
        private static extern IntPtr ReleaseDC(IntPtr hWnd, IntPtr hDc);
        [DllImport("gdi32.dll", SetLastError = true)]
        private static extern int GetDeviceCaps(IntPtr hdc, int nIndex);

        /// <summary>
        /// Awareness is requested before reading the DPI because Windows reports 96 to a process
        /// that is not DPI-aware on a scaled display, which would leave every factor at 1.
        /// </summary>
        static DpiHelper()
        {
            SetDpiAware();

            GetSystemDpi();
        }

        public static float DpiScaleFactorX
        {
            get { return DpiHelper.dpiScaleFactorX; }
            private set { DpiHelper.dpiScaleFactorX = value; }
        }

        public static float DpiScaleFactorY
        {
            get { return DpiHelper.dpiScaleFactorY; }
            private set { DpiHelper.dpiScaleFactorY = value; }
        }

        /// <summary>
        /// Unlike Scaled, this is true for any factor other than 1, including one below 1 or a
        /// difference on the vertical axis only.
        /// </summary>
        public static bool NeedDpiAdjust
        {
            get { return DpiScaleFactorX != 1 || DpiScaleFactorY != 1; }
        }

        public static void SetDpiAware()
        {
            // If already dpiAware no need to be aware again,
            // setdpiaware should only be called once.
            if (dpiAware)
            {
                return;
            }

            var version = System.Environment.OSVersion.Version;
            // SetProcessDPIAware exists from OS major version 6 on, so older systems skip the
            // call; dpiAware is set either way so the version test is not repeated.
            if (version.Major < 6)
            {

            }
            else
            {
                SetProcessDPIAware();
            }
            dpiAware = true;
        }

        /// <summary>
        /// At 144 DPI (factor 1.5), GetScaledValue(15, ScaleXY.X) gives 22.5, truncated to 22; any
        /// ScaleXY other than X takes the vertical factor.
        /// </summary>
        public static int GetScaledValue(int val, ScaleXY scaleXY)
        {
            if (!Scaled)
            {
                return val;
            }
            if (scaleXY == ScaleXY.X)
            {
                return (int)(val * DpiScaleFactorX);
            }
            else
            {
                return (int)(val * DpiScaleFactorY);
            }
        }

        public static float GetScaledValue(float val, ScaleXY scaleXY)
        {
            if (!Scaled)
            {
                return val;
            }
            if (scaleXY == ScaleXY.X)
            {
                return val * DpiScaleFactorX;
            }
            else
            {
                return val * DpiScaleFactorY;
            }
        }

        public static Point GetScaledPoint(Point pt)
        {
            if (!Scaled)
            {
                return pt;
            }

            return new Point(
               (int)(pt.X * DpiScaleFactorX),
               (int)(pt.Y * DpiScaleFactorY)
                );
        }

        public static Point GetScaledPoint(int x, int y)
        {
            if (!Scaled)
            {
                return new Point(x, y);
            }

            return new Point(
               (int)(x * DpiScaleFactorX),
               (int)(y * DpiScaleFactorY)
                );
        }

        public static PointF GetScaledPointF(float x, float y)
        {
            if (!Scaled)
            {
                return new PointF(x, y);
            }

            return new PointF(
               x * DpiScaleFactorX,
               y * DpiScaleFactorY
                );
        }

        public static Size GetScaledSize(Size val)
        {
            if (!Scaled)
            {
                return val;
            }
            return new Size(
               (int)(val.Width * DpiScaleFactorX),
               (int)(val.Height * DpiScaleFactorY)
                );
        }

        public static Size GetScaledSize(int width, int height)
        {
            if (!Scaled)
            {
                return new Size(width, height);
            }
            return new Size(
               (int)(width * DpiScaleFactorX),
               (int)(height * DpiScaleFactorY)
                );
        }

        public static SizeF GetScaledSizeF(SizeF val)
        {
            if (!Scaled)
            {
                return val;
            }
            return new SizeF(
               val.Width * DpiScaleFactorX,
               val.Height * DpiScaleFactorY
                );
        }

        public static SizeF GetScaledSizeF(float width, float height)
        {
            if (!Scaled)
            {
                return new SizeF(width, height);
            }
            return new SizeF(
               width * DpiScaleFactorX,
               height * DpiScaleFactorY
                );
        }

        /// <summary>
        /// Left and Right use the horizontal factor, Top and Bottom the vertical one.
        /// </summary>
        public static Padding GetScaledPadding(Padding val)
        {
            if (!Scaled)
            {
                return val;
            }
            return new Padding(
               (int)(val.Left * DpiScaleFactorX),
               (int)(val.Top * DpiScaleFactorY),
               (int)(val.Right * DpiScaleFactorX),
               (int)(val.Bottom * DpiScaleFactorY)
                );
        }

        public static Padding GetScaledPadding(int left, int top, int right, int bottom)
        {
            if (!Scaled)
            {
                return new Padding(left, top, right, bottom);
            }
            return new Padding(
               (int)(left * DpiScaleFactorX),
               (int)(top * DpiScaleFactorY),
               (int)(right * DpiScaleFactorX),
               (int)(bottom * DpiScaleFactorY)
                );
        }

        public static System.Drawing.Rectangle GetScaledRect(int left, int top, int width, int height)
        {
            if (!Scaled)
            {
                return new Rectangle(left, top, width, height);
            }

            return new Rectangle(
                (int)(left * DpiScaleFactorX),
                (int)(top * DpiScaleFactorY),
                (int)(width * DpiScaleFactorX),
                (int)(height * DpiScaleFactorY)
                );
        }

        /// <summary>
        /// The float casts change nothing, since each product is already a float.
        /// </summary>
        public static System.Drawing.RectangleF GetScaledRectF(float left, float top, float width, float height)
        {
            if (!Scaled)
            {
                return new RectangleF(left, top, width, height);
            }

            return new RectangleF(
                (float)(left * DpiScaleFactorX),
                (float)(top * DpiScaleFactorY),
                (float)(width * DpiScaleFactorX),
                (float)(height * DpiScaleFactorY)
                );
        }

        private static void GetSystemDpi()
        {
            // A zero window handle asks for the device context of the whole screen.
            IntPtr ptr = GetDC(IntPtr.Zero);
            if (ptr != IntPtr.Zero)
            {
                try
                {
                    dpiX = GetDeviceCaps(ptr, DpiHelper.LOGPIXELSX);
                    dpiY = GetDeviceCaps(ptr, DpiHelper.LOGPIXELSY);
                    // 120 DPI gives 1.25 and 144 DPI gives 1.5; a value under 96 gives a factor
                    // below 1.
                    DpiScaleFactorX = dpiX / 96;
                    DpiScaleFactorY = dpiY / 96;
                    // Only the horizontal DPI decides Scaled, even though both factors are used
                    // once it is set.
                    Scaled = dpiX > 96;
                }
                finally
                {
                    // In finally so the screen DC is released even if a query throws.
                    ReleaseDC(IntPtr.Zero, ptr);
                }
            }
        }
    }
}
