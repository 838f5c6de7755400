using Zenvitor.Utils.WinAPI;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenRecorder
{
    /// <summary>
    /// Class used to scale co-ordinates for DPI settings
    /// </summary>
     class  DpiProcessor
    {
        // Variables for holding initialised DPI values
		private static float dpiX = 96f, dpiY = 96f;
        // Variable indicating if we have had success in calling dpi-aware methods
		private static bool dpiAware = false;
        // Variables for holding default scale factor - default 1
		private static float dpiScaleFactorX = 1f, dpiScaleFactorY = 1f;

        // Indication of whether we are in a scaled DPI environment
		public static bool Scaled { get; private set; }

        /// <summary>
        /// Initialisation - Sets the DPI awareness flag, and uses it to ascertain the system DPI values
        /// </summary>
        static DpiProcessor()
        {   
            try
            {
                // Ensure we have our DpiAware attribute set                       
                SetDpiAware();
                // Ascertain the system dpi
                GetSystemDpi();
            }
            catch (Exception)
            {
                // Without user32 (not Windows) the system DPI cannot be read: 96 and no scaling.
            }
        }

        /// <summary>
        /// Getter for the current Scale Factor used in the X axis
        /// </summary>
		public static float DpiScaleFactorX
		{
			get {return dpiScaleFactorX;}
			set {dpiScaleFactorX = value;}
		}

        /// <summary>
        /// Getter for the current Scale Factor used in the Y axis
        /// </summary>
		public static float DpiScaleFactorY
		{
			get {return dpiScaleFactorY;}
			set {dpiScaleFactorY = value;}
		}

        /// <summary>
        /// Gets whether we are in a situation which will require DPI adjustment
        /// </summary>
		public static bool NeedDpiAdjust
		{
            // This tests the factors against 1, while Scaled needs dpiX above 96. At 72 DPI this
            // returns true, yet the GetScaled methods return their input unchanged.
            get { return DpiScaleFactorX != 1 || DpiScaleFactorY != 1; }
		}

        /// <summary>
        /// Calls the Dpi aware interop methods to ensure values passed back are scaled to current Dpi settings
        /// </summary>
		public static void SetDpiAware()
		{
			// Only perform this once, and only if we are dealing with a win6 Environment Version
			if (!dpiAware)
			{
                // Test to ensure we are running Vista or later (major version >= 6)
				if (Environment.OSVersion.Version.Major >= 6)
				{
                    // Dpi API call for Vista and later
					User32.SetProcessDPIAware();
				}
				// Set even before Vista, so the version check runs only once.
				dpiAware = true;
			}
		}

        /// <summary>
        /// Gets an int value scaled by the relevant DPI scaling factor
        /// </summary>
		public static int GetScaledValue(int val, ScaleXY scaleXY = ScaleXY.X)
		{
			// Values pass through unchanged unless the system DPI on X is above 96.
			if (!Scaled)
			{
				return val;
			}

			if (scaleXY == ScaleXY.X)
			{
				// The cast truncates toward zero. At 120 DPI (factor 1.25), 13 becomes 16.25, then
				// 16, and -13 becomes -16.
				return (int)(val * DpiScaleFactorX);
			}
			else
			{
				return (int)(val * DpiScaleFactorY);
			}

		}

        /// <summary>
        /// Gets a float value scaled by the relevant DPI scaling factor
        /// </summary>
		public static float GetScaledValue(float val, ScaleXY scaleXY)
		{
			if (!Scaled)
			{
				return val;
			}

			if (scaleXY == ScaleXY.X)
			{
				// The float overloads keep the fraction that the int overloads drop.
				return val * DpiScaleFactorX;
			}
			else
			{
				return val * DpiScaleFactorY;
			}
		}

        /// <summary>
        /// Gets a scaled point according to current DPI settings
        /// </summary>
		public static Point GetScaledPoint (Point pt)
		{
			if (!Scaled)
			{
				return pt;
			}

			// Each axis is truncated on its own. At 1.25, (3, 5) becomes (3, 6).
			return new Point((int)(pt.X * DpiScaleFactorX), (int)(pt.Y * DpiScaleFactorY));
		}

        /// <summary>
        /// Gets a scaled point according to current DPI settings
        /// </summary>
		public static Point GetScaledPoint(int x, int y)
		{
			if (!Scaled)
			{
				return new Point(x, y);
			}

			return new Point((int)(x * DpiScaleFactorX), (int)(y * DpiScaleFactorY));
		}

        /// <summary>
        /// Gets a scaled point according to current DPI settings
        /// </summary>
		public static PointF GetScaledPointF(float x, float  y)
		{
			if (!Scaled)
			{
				return new PointF(x, y);
			}

			return new PointF(x * DpiScaleFactorX, y * DpiScaleFactorY);
		}

        /// <summary>
        /// Gets a scaled size according to current DPI settings
        /// </summary>
		public static Size GetScaledSize (Size val)
		{
			if (!Scaled)
			{
				return val;
			}

			return new Size((int)(val.Width * DpiScaleFactorX), (int)(val.Height * DpiScaleFactorY));
		}

        /// <summary>
        /// Gets a scaled size according to current DPI settings
        /// </summary>
		public static SizeF GetScaledSizeF(SizeF val)
		{
			if (!Scaled)
			{
				return val;
			}

			return new SizeF(val.Width * DpiScaleFactorX, val.Height * DpiScaleFactorY);
		}

        /// <summary>
        /// Gets a scaled size according to current DPI settings
        /// </summary>
		public static  Size GetScaledSize(int width, int height)
		{
			if (!Scaled)
			{
				return new Size(width, height);
			}

			return new Size((int)(width * DpiScaleFactorX), (int)(height * DpiScaleFactorY));
		}

        /// <summary>
        /// Gets a scaled size according to current DPI settings
        /// </summary>
		public static SizeF GetScaledSizeF(float width, float height)
		{
			if (!Scaled)
			{
				return new SizeF(width, height);
			}

			return new SizeF(width * DpiScaleFactorX, height * DpiScaleFactorY);
		}

        /// <summary>
        /// Gets a scaled padding structure according to current DPI settings
        /// </summary>
        public static Padding GetScaledPadding(Padding val)
		{
			if (!Scaled)
			{
				return val;
			}

			// Left and Right use the X factor, Top and Bottom the Y factor.
			return new Padding((int)(val.Left * DpiScaleFactorX), (int)(val.Top * DpiScaleFactorY), (int)(val.Right * DpiScaleFactorX), (int)(val.Bottom * DpiScaleFactorY));
		}

        /// <summary>
        /// Gets a scaled padding structure according to current DPI settings
        /// </summary>
        public static Padding GetScaledPadding(int left, int top, int right, int bottom)
		{
			if (!Scaled)
			{
				return new Padding (left, top, right, bottom);
			}

			return new Padding((int)(left * DpiScaleFactorX), (int)(top * DpiScaleFactorY), (int)(right * DpiScaleFactorX), (int)(bottom * DpiScaleFactorY));
		}

        #region Static methods

        /// <summary>
        /// Static load-time initialiser for DPI values
        /// </summary>
        private static void GetSystemDpi()
        {        
            // SetDpiAware has already run from the static constructor. On Vista and later this
            // makes the desktop DC report the real DPI rather than a virtualised 96.
            IntPtr hDeskTop = User32.GetDC(IntPtr.Zero);

            // Without a DC, dpi stays at 96, both factors stay at 1, and Scaled stays false.
            if (hDeskTop != IntPtr.Zero)
            {
                try
                {
                    dpiX = User32.GetDeviceCaps(hDeskTop, (int)DeviceCaps.LOGPIXELSX);
                    dpiY = User32.GetDeviceCaps(hDeskTop, (int)DeviceCaps.LOGPIXELSY);

                    // 96 DPI is the 1.0 baseline. For example, 144 DPI gives 1.5.
                    DpiScaleFactorX = dpiX / 96f;
                    DpiScaleFactorY = dpiY / 96f;

                    // Only dpiX decides. If dpiX is 96 and dpiY is higher, nothing is scaled, not
                    // even Y.
                    Scaled = dpiX > 96f;
                }
                finally
                {
                    // Releasing in finally frees the DC even if GetDeviceCaps throws.
                    User32.ReleaseDC(IntPtr.Zero, hDeskTop);
                }
            }
        }

        #endregion
    }
}
