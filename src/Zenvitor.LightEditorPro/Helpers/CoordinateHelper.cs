/*
 * Converts between 96-DPI logical units and device pixels by multiplying or dividing by
 * DpiHelper.DpiScaleFactorX, the horizontal factor, for both axes. Unlike DpiHelper's GetScaled
 * methods, these do not look at DpiHelper.Scaled, so a factor below 1 is applied too. The Point,
 * Size and Rectangle overloads convert each component through the int overloads, which truncate.
 */
using System.Drawing;


namespace Zenvitor.LightEditorPro.Helpers
{
    public static class CoordinateHelper
    {
        public static int ToDeviceDependent(int value)
        {
            // The cast truncates toward zero: 101 at factor 1.25 gives 126.25, then 126.
            return (int)(value * DpiHelper.DpiScaleFactorX);
        }

        public static int ToDeviceIndependent(int value)
        {
            // Truncation can lose a pixel on a round trip: 126 / 1.25 = 100.8 becomes 100, not the
            // 101 it came from.
            return (int)(value / DpiHelper.DpiScaleFactorX);
        }

        public static double ToDeviceDependent(double value)
        {
            return value * DpiHelper.DpiScaleFactorX;
        }

        public static double ToDeviceIndependent(double value)
        {
            return value / DpiHelper.DpiScaleFactorX;
        }

        public static Point ToDeviceDependent(Point pt)
        {
            return new Point(ToDeviceDependent(pt.X), ToDeviceDependent(pt.Y));
        }

        public static Point ToDeviceIndependent(Point pt)
        {
            return new Point(ToDeviceIndependent(pt.X), ToDeviceIndependent(pt.Y));
        }

        public static System.Windows.Point ToDeviceIndependentPoint(Point pt)
        {
            return new System.Windows.Point(ToDeviceIndependent(pt.X), ToDeviceIndependent(pt.Y));
        }

        public static Size ToDeviceDependent(Size size)
        {
            return new Size(ToDeviceDependent(size.Width), ToDeviceDependent(size.Height));
        }

        public static Size ToDeviceIndependent(Size size)
        {
            return new Size(ToDeviceIndependent(size.Width), ToDeviceIndependent(size.Height));
        }

        public static Rectangle ToDeviceDependent(Rectangle rect)
        {
            // Position and size are scaled one by one, so the result's right edge is not always
            // the scaled right edge: at 1.5, Left 1 and Width 1 each give 1, while Right 2 on its
            // own would give 3.
            return new Rectangle(ToDeviceDependent(rect.Left), ToDeviceDependent(rect.Top), ToDeviceDependent(rect.Width), ToDeviceDependent(rect.Height));
        }

        public static Rectangle ToDeviceIndependent(Rectangle rect)
        {
            return new Rectangle(ToDeviceIndependent(rect.Left), ToDeviceIndependent(rect.Top), ToDeviceIndependent(rect.Width), ToDeviceIndependent(rect.Height));
        }

        public static System.Windows.Rect ToDeviceIndependentRect(Rectangle rect)
        {
            var result = new Rectangle(
                ToDeviceIndependent(rect.Left),
                ToDeviceIndependent(rect.Top),
                ToDeviceIndependent(rect.Width),
                ToDeviceIndependent(rect.Height));
            // Components are truncated to ints before becoming doubles, so at factor 1.5 a Left of
            // 125 gives 83, not 83.33.
            return new System.Windows.Rect(result.Left, result.Top, result.Width, result.Height);
        }
    }
}
