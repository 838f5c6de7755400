using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Zenvitor.Infrastructure.Extension
{
    public static partial class MathExt
    {
        /// <summary>
        /// Maps a GDI character set byte to its Windows ANSI code page. Unknown sets return -1, so
        /// callers must check for that before building an Encoding.
        /// </summary>
        public static int ToCodePage(this byte charSet)
        {
            switch (charSet)
            {
                case 00: // Western Europe
                    return 1252; // Latin
                case 128: // Japan (SJIS)
                    return 932;
                case 129: // Korean
                    return 949;
                case 134: // Chinese Simplified (GBK)
                    return 936;
                case 136: // Chinese Traditional (Big5)
                    return 950;
                case 161: // Greek
                    return 1253;
                case 162: // Specific to Turkey and France
                    return 1254;
                case 177: // Hebrew
                    return 1255;
                case 178: // Arabic
                    return 1256;
                case 186: // Baltic
                    return 1257;
                case 204: // Cyrillic
                    return 1251;
                case 222: // Thai
                    return 874;
                case 238: // Extended Latin
                    return 1250;
                default:
                    return -1;
            }
        }
        /// <summary>
        /// Inverse of ToCharSet for the same thirteen code pages. Any other code page returns 1,
        /// not 0, so an unmapped page never reads as the Western Europe set.
        /// </summary>
        public static byte ToCharSet(this int codePage)
        {
            switch (codePage)
            {
                case 1252: return 00; // Latin (Western Europe)
                case 0932: return 128; // Japan (SJIS)
                case 0949: return 129; // Korean
                case 0936: return 134; // Chinese Simplified (GBK)
                case 0950: return 136; // Chinese Traditional (Big5)
                case 1253: return 161; // Greek
                case 1254: return 162; // Specific to Turkey and France
                case 1255: return 177; // Hebrew
                case 1256: return 178; // Arabic
                case 1257: return 186; // Baltic
                case 1251: return 204; // Cyrillic
                case 0874: return 222; // Thai
                case 1250: return 238; // Extended Latin
                default: return 1;
            }
        }
        /// <summary>
        /// Packs two bytes into a short-sized value, for example low 0x34 and high 0x12 give
        /// 0x1234. Each argument is cast to short first, so the cast throws OverflowException when
        /// an argument lies outside the short range.
        /// </summary>
        public static int MakeShort(int low, int high)
        {
            return checked((short)high << 8 | ((short)low & 0xFF));
        }
        /// <summary>
        /// Packs two 16-bit halves into an int, for example low 0x5678 and high 0x1234 give
        /// 0x12345678. Bits of high above 16 are shifted out, and only the low 16 bits of low are
        /// kept.
        /// </summary>
        public static int MakeInt(this int low, int high)
        {
            return high << 16 | (low & 0xFFFF);
        }
        public static long MakeLong(int low, int high)
        {
            // The mask is a uint literal, so low is widened through long first. A negative low
            // therefore keeps only its low 32 bits and does not spread its sign into the high
            // word.
            return (long)high << 32 | (low & 0xFFFFFFFF);
        }
        /// <summary>
        /// Message parameters are packed the same way as LParam, as a 32-bit value widened to the
        /// pointer size.
        /// </summary>
        public static IntPtr MakeWParam(int low, int high)
        {
            return MakeLParam(low, high);
        }
        public static IntPtr MakeLParam(this int low, int high)
        {
            return (IntPtr)MathExt.MakeInt(low, high);
        }
        public static int HiWord(this IntPtr n)
        {
            // The checked cast throws on 64-bit pointers whose value does not fit in an int.
            return HiWord(checked((int)(long)n));
        }
        public static int LoWord(this IntPtr n)
        {
            return LoWord(checked((int)(long)n));
        }
        public static int HiWord(this int n)
        {
            // The mask strips the sign bits that the arithmetic shift copies in, so 0xFFFF0000 as
            // an int gives 0xFFFF and not -1.
            return (n >> 16) & 0xFFFF;
        }
        public static int LoWord(this int n)
        {
            return n & 0xFFFF;
        }
        public static int SignedHiWord(this IntPtr n)
        {
            return SignedHiWord(checked((int)(long)n));
        }
        public static int SignedLoWord(this IntPtr n)
        {
            return SignedLoWord(checked((int)(long)n));
        }
        public static int SignedHiWord(this int n)
        {
            // Reads the high word as a signed 16-bit number, for example 0xFFFF gives -1. This is
            // useful for screen coordinates that can be negative.
            return unchecked((short)HiWord(n));
        }
        public static int SignedLoWord(this int n)
        {
            return unchecked((short)LoWord(n));
        }
        public static int HiDWord(this IntPtr n)
        {
            return HiDWord((long)n);
        }
        public static int LoDWord(this IntPtr n)
        {
            return LoDWord((long)n);
        }
        public static int HiDWord(this long n)
        {
            // The mask keeps the upper 32 bits, and the checked cast throws whenever the top bit
            // is set, so a negative n raises OverflowException.
            return checked((int)((n >> 32) & 0xFFFFFFFF));
        }
        public static int LoDWord(this long n)
        {
            return checked((int)(n & 0xFFFFFFFF));
        }
        public static int SignedHiDWord(this IntPtr n)
        {
            return SignedHiDWord((long)n);
        }
        public static int SignedLoDWord(this IntPtr n)
        {
            return SignedLoDWord((long)n);
        }
        /// <summary>
        /// These simply call the unsigned versions, so they share the same overflow behaviour.
        /// </summary>
        public static int SignedHiDWord(this long n)
        {
            return HiDWord(n);
        }
        public static int SignedLoDWord(this long n)
        {
            return LoDWord(n);
        }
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
        /// True when value lies within the inclusive range, whichever bound is larger.
        /// </summary>
        public static bool IsClamp<T>(this T value, T value1, T value2)
                    where T : System.IComparable<T>
        {
            return value1.CompareTo(value2) > 0 ?
                (value1.CompareTo(value) >= 0 &&
                value.CompareTo(value2) >= 0) : (value2.CompareTo(value) >= 0 &&
                value.CompareTo(value1) >= 0);
        }
        /// <summary>
        /// Like IsClamp but both bounds are excluded, so (5, 5, 10) is false.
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
        /// Excludes the larger bound and includes the smaller one, whichever argument it is.
        /// </summary>
        public static bool IsClampNeqL<T>(this T value, T value1, T value2)
        where T : System.IComparable<T>
        {
            return value1.CompareTo(value2) > 0 ?
                (value1.CompareTo(value) > 0 &&
                value.CompareTo(value2) >= 0) : (value2.CompareTo(value) > 0 &&
                value.CompareTo(value1) >= 0);
        }
        /// <summary>
        /// Excludes the smaller bound and includes the larger one, whichever argument it is.
        /// </summary>
        public static bool IsClampNeqR<T>(this T value, T value1, T value2)
        where T : System.IComparable<T>
        {
            return value1.CompareTo(value2) > 0 ?
                (value1.CompareTo(value) >= 0 &&
                value.CompareTo(value2) > 0) : (value2.CompareTo(value) >= 0 &&
                value.CompareTo(value1) > 0);
        }
        /// <summary>
        /// Counts decimal digits with a balanced comparison tree. Zero and every negative value
        /// give 1, because the first test they pass is value less than 10.
        /// </summary>
        public static int IntLength(long value)
        {
            return
                value < 100000 ?
                    (value < 10 ? 1 :
                        (value < 100 ? 2 :
                            (value < 1000 ? 3 :
                                (value < 10000 ? 4 : 5)))) :
                value < 10000000000 ?
                    (value < 1000000 ? 6 :
                        (value < 10000000 ? 7 :
                            (value < 100000000 ? 8 :
                                (value < 1000000000 ? 9 : 10)))) :
                value < 1000000000000000 ?
                    (value < 100000000000 ? 11 :
                        (value < 1000000000000 ? 12 :
                            (value < 10000000000000 ? 13 :
                                (value < 100000000000000 ? 14 : 15)))) :
                value < 10000000000000000 ? 16 : (value < 100000000000000000 ? 17 :
                    (value < 1000000000000000000 ? 18 : (checked((ulong)value) < 10000000000000000000u ? 19 : 20)));
                          
        }
        public static char IntToHex(int value)
        {
            // Gives a lowercase hex digit for 0 to 15, so 11 gives 'b'. Values outside that range
            // give other characters rather than an error.
            return value <= 9 ? checked((char)(48 + value)) : checked((char)(97 + value - 10));
        }
        /// <summary>
        /// A null argument is treated as absent, so the other one is returned. Both null gives
        /// null.
        /// </summary>
        public static int? Min(int? value1, int? value2)
        {
            return (value1 == null) ? value2 : ((value2 == null) ? value1 : Math.Min(value1.Value, value2.Value));
        }
        public static int? Max(int? value1, int? value2)
        {
            return (value1 == null) ? value2 : ((value2 == null) ? value1 : Math.Max(value1.Value, value2.Value));
        }
        public static double? Min(double? value1, double? value2)
        {
            return (value1 == null) ? value2 : ((value2 == null) ? value1 : Math.Min(value1.Value, value2.Value));
        }
        public static double? Max(double? value1, double? value2)
        {
            return (value1 == null) ? value2 : ((value2 == null) ? value1 : Math.Max(value1.Value, value2.Value));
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
        /// <summary>
        /// Uses binary multiples, 1024 to the power of the unit, with at most two decimals and
        /// thousands grouping. For example 1536 with KB gives "1.5".
        /// </summary>
        public static string ToFileSizeFormatWithoutUnit(this long size, FormatFileSizeUnit unit)
        {
            switch (unit)
            {
                case FormatFileSizeUnit.B:
                    return string.Format("{0:#,##0}", size);
                case FormatFileSizeUnit.KB:
                    return string.Format("{0:#,##0.##}", (size) / 1024.0);
                case FormatFileSizeUnit.MB:
                    return string.Format("{0:#,##0.##}", (size) / 1048576.0);
                case FormatFileSizeUnit.GB:
                    return string.Format("{0:#,##0.##}", (size) / 1073741824.0);
                case FormatFileSizeUnit.TB:
                    return string.Format("{0:#,##0.##}", (size) / 1099511627776.0);
                case FormatFileSizeUnit.PB:
                    return string.Format("{0:#,##0.##}", (size) / 1125899906842624.0);
                case FormatFileSizeUnit.EB:
                    return string.Format("{0:#,##0.##}", (size) / 1152921504606847000.0);
                case FormatFileSizeUnit.ZB:
                    return string.Format("{0:#,##0.##}", (size) / 1180591620717411300000.0);
                case FormatFileSizeUnit.YB:
                    return string.Format("{0:#,##0.##}", (size) / 1208925819614629200000000.0);
            }
            // An unlisted unit falls back to whole bytes.
            return string.Format("{0:#,##0}", size);
        }
        public static string ToFileSizeFormat(this long size, FormatFileSizeUnit unit)
        {
            string formattedString = ToFileSizeFormatWithoutUnit(size, unit);

            switch (unit)
            {
                case FormatFileSizeUnit.B:
                    formattedString += " Bytes";
                    break;
                case FormatFileSizeUnit.KB:
                    formattedString += " KB";
                    break;
                case FormatFileSizeUnit.MB:
                    formattedString += " MB";
                    break;
                case FormatFileSizeUnit.GB:
                    formattedString += " GB";
                    break;
                case FormatFileSizeUnit.TB:
                    formattedString += " TB";
                    break;
                case FormatFileSizeUnit.PB:
                    formattedString += " PB";
                    break;
                case FormatFileSizeUnit.EB:
                    formattedString += " EB";
                    break;
                case FormatFileSizeUnit.ZB:
                    formattedString += " ZB";
                    break;
                case FormatFileSizeUnit.YB:
                    formattedString += " YB";
                    break;
                default:
                    formattedString += " Bytes";
                    break;
            }
            return formattedString;
        }
        /// <summary>
        /// The unit is chosen at decimal thresholds, but the value is divided by binary powers. So
        /// 1,000,000 bytes prints as "976.56 KB" and not "1 MB".
        /// </summary>
        public static string ToFileSizeFormat(this long size)
        {
            if (size < 1000)
            {
                return ToFileSizeFormat(size, FormatFileSizeUnit.B);
            }
            else if (size < 1000000)
            {
                return ToFileSizeFormat(size, FormatFileSizeUnit.KB);
            }
            else if (size < 1000000000)
            {
                return ToFileSizeFormat(size, FormatFileSizeUnit.MB);
            }
            else if (size < 1000000000000)
            {
                return ToFileSizeFormat(size, FormatFileSizeUnit.GB);
            }
            else if (size < 1000000000000000)
            {
                return ToFileSizeFormat(size, FormatFileSizeUnit.TB);
            }
            else if (size < 1000000000000000000)
            {
                return ToFileSizeFormat(size, FormatFileSizeUnit.PB);
            }
            else if (size < 1000000000000000000000.0)
            {
                return ToFileSizeFormat(size, FormatFileSizeUnit.EB);
            }
            else if (size < 1000000000000000000000000.0)
            {
                return ToFileSizeFormat(size, FormatFileSizeUnit.ZB);
            }
            else
            {
                return ToFileSizeFormat(size, FormatFileSizeUnit.YB);
            }
        }
    }
    partial class MathExt
    {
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
        /// <summary>
        /// A functional quicksort built through a recursion helper. The first element is the pivot,
        /// and equal elements go to the right part, so duplicates are kept. Sorted input makes the
        /// recursion as deep as the list is long.
        /// </summary>
        public static readonly Func<IEnumerable<int>, IEnumerable<int>> QSort = Recursion.CreateRecursionFunction(
            (Func<IEnumerable<int>, IEnumerable<int>> f) => (IEnumerable<int> l) => l.Any() ?
            f((from e in l.Skip(1) where e < l.First() select e)).Concat(Enumerable.Repeat(l.First(), 1)).Concat(f((from e in l.Skip(1) where e >= l.First() select e))) :
            Enumerable.Empty<int>());
    }
}
