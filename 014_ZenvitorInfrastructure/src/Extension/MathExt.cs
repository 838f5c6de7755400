using System;

namespace Zenvitor.Infrastructure.Extension
{
    /// <summary>
    /// The public numeric helpers of this library. The members follow the copy in
    /// Zenvitor.Utils.VideoConverter (Infrastructure/Extension/MathExt.cs).
    /// </summary>
    public static class MathExt
    {
        /// <summary>
        /// Limits value to the range between value1 and value2, in either order. For example, 15
        /// clamped to (10, 5) gives 10, and 3 gives 5.
        /// </summary>
        public static T Clamp<T>(this T value, T value1, T value2)
                    where T : System.IComparable<T>
        {
            return value1.CompareTo(value2) > 0 ?
                        (value2.CompareTo(value) <= 0 ?
                            (value.CompareTo(value1) <= 0 ?
                                value : value1) : value2) : (value1.CompareTo(value) <= 0 ?
                                    (value.CompareTo(value2) <= 0 ?
                                        value : value2) : value1);
        }
        /// <summary>
        /// True when value lies strictly between the bounds, whichever is larger, so (5, 5, 10)
        /// is false.
        /// </summary>
        public static bool IsClampNeq<T>(this T value, T value1, T value2)
                    where T : System.IComparable<T>
        {
            return value1.CompareTo(value2) > 0 ?
                (value1.CompareTo(value) > 0 &&
                value.CompareTo(value2) > 0) : (value2.CompareTo(value) > 0 &&
                value.CompareTo(value1) > 0);
        }
        /// <summary>
        /// The tolerance is float epsilon (2^-23) scaled by the sum of the magnitudes plus 10. The
        /// added 10 gives a floor of about 1.2E-6 when both values are near zero.
        /// </summary>
        public static bool ApproxEquals(this float value1, float value2)
        {
            unchecked
            {
                if (value1.Equals(value2))
                {
                    return true;
                }
                // After the exact Equals test, any infinity or NaN is unequal. Equals has already
                // matched two NaNs or two equal infinities.
                if (float.IsInfinity(value1) || float.IsNaN(value1) || float.IsInfinity(value2) || float.IsNaN(value2))
                {
                    return false;
                }
                // Example: 1000 and 1000.0001 are equal, since 0.0001 is within 1.19E-7 times
                // 2010, about 2.4E-4.
                return Math.Abs(value1 - value2) <= 1.1920928955078125E-07 * (Math.Abs(value1) + Math.Abs(value2) + 10d);
            }
        }
        public static bool ApproxEquals(this double value1, double value2)
        {
            unchecked
            {
                if (value1.Equals(value2))
                {
                    return true;
                }
                if (double.IsInfinity(value1) || double.IsNaN(value1) || double.IsInfinity(value2) || double.IsNaN(value2))
                {
                    return false;
                }
                // Same rule as the float version, using double epsilon (2^-52).
                return Math.Abs(value1 - value2) <= 2.220446049250313E-16 * (Math.Abs(value1) + Math.Abs(value2) + 10d);
            }
        }
        /// <summary>
        /// Rounds to the nearest integer as C's rint does, with halves going to the even
        /// neighbour, so 822.5 gives 822 and 823.5 gives 824.
        /// </summary>
        public static int Rint(double value)
        {
            return (int)Math.Round(value, MidpointRounding.ToEven);
        }
        public enum FormatFileSizeUnit
        {
            B = 0,
            KB = 1,
            MB = 2,
            GB = 3,
            TB = 4,
            PB = 5,
            EB = 6,
            ZB = 7,
            YB = 8,
            Bytes = B
        }
    }
}
