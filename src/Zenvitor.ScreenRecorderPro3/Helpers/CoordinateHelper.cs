/*
 * Converts coordinates, sizes and rectangles between device-independent units and pixels, using
 * the scale factor from DpiHelper. Each composite type is converted one field at a time through
 * the scalar overloads. Integer results are truncated, while double results keep their fractions.
 * Both axes use DpiScaleFactorX, so the Y values use the horizontal factor.
 */
using System.Drawing;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    public static class CoordinateHelper
    {
        // Device-independent units (1/96th inch per unit)
        // Device-dependent units (1 unit per pixel)
        public static int ToDeviceDependent(this int value)
        {
            // Casting truncates toward zero: 101 at 1.25 gives 126, because 126.25 is cut down.
            return (int)(value * DpiHelper.DpiScaleFactorX);
        }

        public static int ToDeviceIndependent(this int value)
        {
            // Truncation means a round trip can lose a pixel: 126 / 1.25 = 100.8, which becomes
            // 100.
            return (int)(value / DpiHelper.DpiScaleFactorX);
        }

        public static double ToDeviceDependent(this double value)
        {
            // Keeps the fraction: 101 at 1.25 gives 126.25.
            return value * DpiHelper.DpiScaleFactorX;
        }
        public static double ToDeviceIndependent(this double value)
        {
            return value / DpiHelper.DpiScaleFactorX;
        }

        public static Point ToDeviceDependent(this Point pt)
        {
            // Each coordinate goes through the int overload, so both are truncated.
            return new Point(ToDeviceDependent(pt.X), ToDeviceDependent(pt.Y));
        }

        public static Point ToDeviceIndependent(this Point pt)
        {
            return new Point(ToDeviceIndependent(pt.X), ToDeviceIndependent(pt.Y));
        }

        /// <summary>
        /// The int overload runs first, so the fraction is lost before widening to double: X 101 at
        /// 1.25 gives 80.8, cut to 80, then 80.0.
        /// </summary>
        public static System.Windows.Point ToDeviceIndependentPoint(this System.Drawing.Point pt)
        {
            return new System.Windows.Point(ToDeviceIndependent(pt.X), ToDeviceIndependent(pt.Y));
        }

        public static System.Windows.Point ToDeviceIndependentPoint(this System.Windows.Point pt)
        {
            // pt.X is a double here, so the double overload runs and 101 at 1.25 stays 80.8.
            return new System.Windows.Point(ToDeviceIndependent(pt.X), ToDeviceIndependent(pt.Y));
        }

        public static Size ToDeviceDependent(this Size size)
        {
            // Width and height are each truncated on their own.
            return new Size(ToDeviceDependent(size.Width), ToDeviceDependent(size.Height));
        }


        public static Size ToDeviceIndependent(this Size size)
        {
            return new Size(ToDeviceIndependent(size.Width), ToDeviceIndependent(size.Height));
        }

        public static Rectangle ToDeviceDependent(this Rectangle rect)
        {
            // Edges and size are scaled separately, so the right edge can differ from scaling
            // Right directly: Left 1, Width 1 at 1.5 gives Left 1, Width 1, right edge 2, but 2 ×
            // 1.5 = 3.
            return new Rectangle(
                ToDeviceDependent(rect.Left),
                ToDeviceDependent(rect.Top),
                ToDeviceDependent(rect.Width),
                ToDeviceDependent(rect.Height));
        }

        public static Rectangle ToDeviceIndependent(this Rectangle rect)
        {
            // Same per-field truncation as above, dividing instead of multiplying.
            return new Rectangle(
                ToDeviceIndependent(rect.Left),
                ToDeviceIndependent(rect.Top),
                ToDeviceIndependent(rect.Width),
                ToDeviceIndependent(rect.Height));
        }

        /// <summary>
        /// Uses the double overloads so no fraction is lost, unlike the Rectangle overload.
        /// </summary>
        public static System.Windows.Rect ToDeviceIndependentRect(this Rectangle rect)
        {
            return new System.Windows.Rect(
                ToDeviceIndependent((double)rect.Left),
                ToDeviceIndependent((double)rect.Top),
                ToDeviceIndependent((double)rect.Width),
                ToDeviceIndependent((double)rect.Height));
        }
    }
}
