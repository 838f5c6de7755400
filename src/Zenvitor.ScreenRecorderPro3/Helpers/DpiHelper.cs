/*
 * Reads the screen's logical DPI once and keeps it as X and Y factors relative to 96. The static
 * constructor marks the process DPI aware first and only then reads the DPI. When Scaled is set,
 * every GetScaled* method multiplies its input by those factors; otherwise it returns the input
 * unchanged. This lets callers convert layout values to the physical pixels used for screen
 * capture. Integer overloads truncate after scaling, and all state is static and set only inside
 * this class.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Forms;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    /// <summary>
    /// DpiScaleHelper类用于处理复杂环境下控件尺寸适配问题
    /// 包括由Windows Vista/7/8/8.1/10引入系统级的缩放
    /// 显示系统本身带来的控件与底层gdi+之间坐标偏差等问题
    /// 主要应用于需要捕捉屏幕的程序
    /// </summary>
    public class DpiHelper
    {
        /// <summary>
        /// Set only in GetSystemDpi, and only from the horizontal DPI: 120 DPI gives true, while 96
        /// or less gives false. As a result, the scaling methods apply the Y factor only when X is
        /// also above 96.
        /// </summary>
        public static bool Scaled { get; private set; }

        public static float DpiScaleFactorX
        {
            get { return dpiScaleFactorX; }
            private set { dpiScaleFactorX = value; }
        }
        public static float DpiScaleFactorY
        {
            get { return dpiScaleFactorY; }
            private set { dpiScaleFactorY = value; }
        }
        /// <summary>
        /// Compares the factors rather than Scaled. A DPI below 96 (a factor under 1) makes this
        /// true while the GetScaled* methods still return their inputs unchanged.
        /// </summary>
        public static bool NeedDpiAdjust
        {
            get { return DpiScaleFactorX != 1 || DpiScaleFactorY != 1; }
        }

        /// <summary>
        /// Baseline logical DPI. These stay at 96 if the screen DC cannot be obtained, which leaves
        /// both factors at 1.
        /// </summary>
        private static float dpiX = 96;
        private static float dpiY = 96;

        private static bool dpiAware = false;
        private static float dpiScaleFactorX = 1f;
        private static float dpiScaleFactorY = 1f;

        /// <summary>
        /// GetDeviceCaps indices for logical pixels per inch along X and Y.
        /// </summary>
        private const int LOGPIXELSX = 88;
        private const int LOGPIXELSY = 90;

        [DllImport("user32.dll", SetLastError = true)]
        static extern bool SetProcessDPIAware();
        [DllImport("user32.dll", SetLastError = true)]
        static extern System.IntPtr GetDC(System.IntPtr ptr);
        [DllImport("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
        static extern System.IntPtr ReleaseDC(System.IntPtr hWnd, System.IntPtr hDc);
        [DllImport("gdi32", SetLastError = true)]
        static extern int GetDeviceCaps(System.IntPtr hdc, int nIndex);

        /// <summary>
        /// Awareness must be set before the DPI is read. A process not marked DPI aware is given
        /// virtualized metrics, so GetDeviceCaps would report 96 on a scaled display and both
        /// factors would stay 1.
        /// </summary>
        static DpiHelper()
        {
            SetDpiAware();
            GetSystemDpi();
        }

        /// <summary>
        /// 此方法用于设置进程的DPI识别状态
        /// </summary>
        public static void SetDpiAware()
        {
            // The flag makes repeated calls a no-op. The native call's return value is not
            // checked, so the flag is set regardless of its outcome.
            if (!dpiAware)
            {
                //Windows Vista
                if (Environment.OSVersion.Version.Major >= 6)
                {
                    SetProcessDPIAware();
                }
                dpiAware = true;
            }
        }

        #region GetScaledValue

        /// <summary>
        /// 获取被缩放后的值
        /// </summary>
        /// <param name="val">未被缩放前的值</param>
        /// <param name="scaleXY"></param>
        /// <returns>被缩放后的值</returns>
        public static int GetScaledValue(int val, ScaleXY scaleXY)
        {
            if (!Scaled)
                return val;
            // Truncates toward zero. At 120 DPI the factor is 1.25, so 100 becomes 125 and 15
            // becomes 18 (18.75 cut).
            if (scaleXY == ScaleXY.X)
                return (int)(val * DpiScaleFactorX);
            else
                return (int)(val * DpiScaleFactorY);
        }

        /// <summary>
        /// The float overload keeps the fraction: 15 at factor 1.25 returns 18.75.
        /// </summary>
        public static float GetScaledValue(float val, ScaleXY scaleXY)
        {
            if (!Scaled)
                return val;
            if (scaleXY == ScaleXY.X)
                return val * DpiScaleFactorX;
            else
                return val * DpiScaleFactorY;
        }

        /// <summary>
        /// 获取被缩放后的点
        /// </summary>
        /// <param name="pt">未被缩放前的点</param>
        /// <returns>被缩放后的点</returns>
        public static System.Drawing.Point GetScaledPoint(System.Drawing.Point pt)
        {
            if (!Scaled)
                return pt;
            else
            {
                System.Drawing.Point npt = new System.Drawing.Point();
                // Each axis uses its own factor. At 144 DPI (factor 1.5), the point (10, 7)
                // becomes (15, 10), with 10.5 truncated.
                npt.X = (int)(pt.X * DpiScaleFactorX);
                npt.Y = (int)(pt.Y * DpiScaleFactorY);
                return npt;
            }
        }

        public static System.Drawing.Point GetScaledPoint(int x, int y)
        {
            if (!Scaled)
                return new System.Drawing.Point(x, y);
            else
            {
                System.Drawing.Point npt = new System.Drawing.Point();
                npt.X = (int)(x * DpiScaleFactorX);
                npt.Y = (int)(y * DpiScaleFactorY);
                return npt;
            }
        }


        /// <summary>
        /// The PointF and SizeF variants apply the same factors without truncation.
        /// </summary>
        public static System.Drawing.PointF GetScaledPointF(float x, float y)
        {
            if (!Scaled)
                return new System.Drawing.PointF(x, y);
            else
            {
                System.Drawing.PointF npt = new System.Drawing.PointF();
                npt.X = x * DpiScaleFactorX;
                npt.Y = y * DpiScaleFactorY;
                return npt;
            }
        }

        /// <summary>
        /// 获取被缩放后的尺寸
        /// </summary>
        /// <param name="size">未被缩放前的尺寸</param>
        /// <returns>被缩放后的尺寸</returns>
        public static System.Drawing.Size GetScaledSize(System.Drawing.Size size)
        {
            if (!Scaled)
                return size;
            else
            {
                System.Drawing.Size nsize = new System.Drawing.Size();
                nsize.Width = (int)(size.Width * DpiScaleFactorX);
                nsize.Height = (int)(size.Height * DpiScaleFactorY);
                return nsize;
            }
        }

        public static System.Drawing.Size GetScaledSize(int width, int height)
        {
            if (!Scaled)
                return new System.Drawing.Size(width, height);
            else
            {
                System.Drawing.Size nsize = new System.Drawing.Size();
                nsize.Width = (int)(width * DpiScaleFactorX);
                nsize.Height = (int)(height * DpiScaleFactorY);
                return nsize;
            }
        }

        public static System.Drawing.SizeF GetScaledSizeF(System.Drawing.SizeF size)
        {
            if (!Scaled)
                return size;
            else
            {
                System.Drawing.SizeF nsize = new System.Drawing.SizeF();
                nsize.Width = size.Width * DpiScaleFactorX;
                nsize.Height = size.Height * DpiScaleFactorY;
                return nsize;
            }
        }

        public static System.Drawing.SizeF GetScaledSizeF(float width, float height)
        {
            if (!Scaled)
                return new System.Drawing.SizeF(width, height);
            else
            {
                System.Drawing.SizeF nsize = new System.Drawing.SizeF();
                nsize.Width = width * DpiScaleFactorX;
                nsize.Height = height * DpiScaleFactorY;
                return nsize;
            }
        }

        /// <summary>
        /// 空白距离转换
        /// </summary>
        /// <param name="padding"></param>
        /// <returns></returns>
        public static System.Windows.Forms.Padding GetScaledPadding(System.Windows.Forms.Padding padding)
        {
            if (!Scaled)
                return padding;
            else
                return new Padding((int)(padding.Left * DpiScaleFactorX), (int)(padding.Top * DpiScaleFactorY), (int)(padding.Right * DpiScaleFactorX), (int)(padding.Bottom * DpiScaleFactorY));
        }

        /// <summary>
        /// In both padding overloads, left and right use the X factor and top and bottom use the Y
        /// factor, each truncated separately.
        /// </summary>
        public static System.Windows.Forms.Padding GetScaledPadding(int left, int top, int right, int bottom)
        {
            if (!Scaled)
                return new System.Windows.Forms.Padding(left, top, right, bottom);
            else
                return new Padding((int)(left * DpiScaleFactorX), (int)(top * DpiScaleFactorY), (int)(right * DpiScaleFactorX), (int)(bottom * DpiScaleFactorY));
        }

        /// <summary>
        /// Origin and size are both scaled, so the rectangle moves as well as grows: (10, 10, 100,
        /// 50) at 1.25 gives (12, 12, 125, 62).
        /// </summary>
        public static System.Drawing.Rectangle GetScaledRect(int left, int top, int width, int height)
        {
            if (!Scaled)
                return new System.Drawing.Rectangle(left, top, width, height);
            else
                return new System.Drawing.Rectangle((int)(left * DpiScaleFactorX), (int)(top * DpiScaleFactorY), (int)(width * DpiScaleFactorX), (int)(height * DpiScaleFactorY));
        }

        public static System.Drawing.RectangleF GetScaledRectF(float left, float top, float width, float height)
        {
            if (!Scaled)
                return new System.Drawing.RectangleF(left, top, width, height);
            else
                return new System.Drawing.RectangleF(left * DpiScaleFactorX, top * DpiScaleFactorY, width * DpiScaleFactorX, height * DpiScaleFactorY);
        }
        #endregion

        /// <summary>
        /// 获取当前系统DPI
        /// </summary>
        private static void GetSystemDpi()
        {
            // GetDC with a null window returns the DC for the whole screen. If it fails, the DPI
            // fields keep their 96 defaults and Scaled stays false.
            IntPtr hdc = GetDC(System.IntPtr.Zero);
            if (hdc != System.IntPtr.Zero)
            {
                try
                {
                    dpiX = GetDeviceCaps(hdc, LOGPIXELSX);
                    dpiY = GetDeviceCaps(hdc, LOGPIXELSY);

                    // The factor is the DPI over the 96 baseline, e.g. 144 / 96 = 1.5.
                    DpiScaleFactorX = dpiX / 96F;
                    DpiScaleFactorY = dpiY / 96F;
                    Scaled = dpiX > 96;
                }
                finally
                {
                    // Released in finally so the screen DC is returned even if reading it throws.
                    // The null window handle matches the one passed to GetDC.
                    ReleaseDC(System.IntPtr.Zero, hdc);
                }
            }
        }
    }

}
