/*
 * Converts byte counts to and from binary units, where each unit step is a factor of 1024.
 * FormatSizeFromByte picks the largest unit that keeps the value at or above 1 and returns it in a
 * SizeUnit. The two extension methods convert between a byte count and a value in a unit the
 * caller chooses, with no shared state. Going from bytes to a unit rounds to two places and going
 * back truncates, so a round trip can lose bytes.
 */
using Zenvitor.Infrastructure.Extension;
using System;

namespace Zenvitor.Media.Editing
{
    public static class FormatSizeOperate
    {
        /// <summary>
        /// The index into this array equals the number of divisions by 1024, and each entry is
        /// parsed by name into MathExt.FormatFileSizeUnit.
        /// </summary>
        static readonly string[] units = { "B", "KB", "MB", "GB", "TB", "PB", "EB", "ZB", "YB" };
        /// <summary>
        /// Splits an arbitrary, 64-bit file size into a value and its unit,
        /// with the value rounded to two decimal places, e.g. 4.2 KB or 1.43 GB
        /// </summary>
        public static SizeUnit FormatSizeFromByte(long size, int decimals = 1)
        {
            SizeUnit result = new SizeUnit();
            // Make sure there are no incorrect decimals places 
            if (decimals < 0 || decimals > 15)
            {
                decimals = 2;
            }

            // Double can contain large values, so there is no danger to use double here 
            double fileSize = size;
            int i = 0;

            // And divide it while it fits the unit size 
            while (fileSize >= 1024 && i < units.Length)
            {
                fileSize /= 1024;
                i++;
            }
            result.Size = Math.Round(fileSize, 2);
            // The unit is found by its string name, so each entry in units must spell a member of
            // the enum exactly.
            result.Unit = (MathExt.FormatFileSizeUnit)Enum.Parse(typeof(MathExt.FormatFileSizeUnit), units[i]);
            return result;
        }

        /// <summary>
        /// Gives the byte count in the requested unit, rounded to two places; for example, 1536
        /// with KB gives 1.5.
        /// </summary>
        public static double ToFileSizeFormatWithoutUnit(this long size, MathExt.FormatFileSizeUnit unit)
        {
            double dSize = 0;
            switch (unit)
            {
                case MathExt.FormatFileSizeUnit.KB:
                    // The cast to double comes before the division, so the division is not integer
                    // division and keeps the fraction.
                    dSize = (double)size / 1024;
                    break;
                case MathExt.FormatFileSizeUnit.MB:
                    dSize = (double)size / 1024 / 1024;
                    break;
                case MathExt.FormatFileSizeUnit.GB:
                    dSize = (double)size / 1024 / 1024 / 1024;
                    break;
                case MathExt.FormatFileSizeUnit.TB:
                    dSize = (double)size / 1024 / 1024 / 1024 / 1024;
                    break;
                case MathExt.FormatFileSizeUnit.PB:
                    dSize = (double)size / 1024 / 1024 / 1024 / 1024 / 1024;
                    break;
                case MathExt.FormatFileSizeUnit.EB:
                    dSize = (double)size / 1024 / 1024 / 1024 / 1024 / 1024 / 1024;
                    break;
                case MathExt.FormatFileSizeUnit.ZB:
                    dSize = (double)size / 1024 / 1024 / 1024 / 1024 / 1024 / 1024 / 1024;
                    break;
                case MathExt.FormatFileSizeUnit.YB:
                    dSize = (double)size / 1024 / 1024 / 1024 / 1024 / 1024 / 1024 / 1024 / 1024;
                    break;
                case MathExt.FormatFileSizeUnit.B:
                // B and any enum value not listed here return the byte count unchanged.
                default:
                    dSize = size;
                    break;
            }
            return Math.Round(dSize, 2);
        }

        /// <summary>
        /// Turns a value in the given unit back into bytes; for example, 1.5 with MB gives 1572864.
        /// </summary>
        public static long ToFileBSizeWithUnit(this double size, MathExt.FormatFileSizeUnit unit)
        {
            double dSize = 0;
            switch (unit)
            {
                case MathExt.FormatFileSizeUnit.KB:
                    dSize = size * 1024;
                    break;
                case MathExt.FormatFileSizeUnit.MB:
                    dSize = size * 1024 * 1024;
                    break;
                case MathExt.FormatFileSizeUnit.GB:
                    dSize = size * 1024 * 1024 * 1024;
                    break;
                case MathExt.FormatFileSizeUnit.TB:
                    dSize = size * 1024 * 1024 * 1024 * 1024;
                    break;
                case MathExt.FormatFileSizeUnit.PB:
                    dSize = size * 1024 * 1024 * 1024 * 1024 * 1024;
                    break;
                case MathExt.FormatFileSizeUnit.EB:
                    dSize = size * 1024 * 1024 * 1024 * 1024 * 1024 * 1024;
                    break;
                case MathExt.FormatFileSizeUnit.ZB:
                    dSize = size * 1024 * 1024 * 1024 * 1024 * 1024 * 1024 * 1024;
                    break;
                case MathExt.FormatFileSizeUnit.YB:
                    dSize = size * 1024 * 1024 * 1024 * 1024 * 1024 * 1024 * 1024 * 1024;
                    break;
                case MathExt.FormatFileSizeUnit.B:
                default:
                    dSize = size;
                    break;
            }
            // The cast truncates toward zero, so fractional bytes are dropped: 0.001 KB is 1.024
            // bytes and becomes 1.
            return (long)dSize;

        }
    }

    /// <summary>
    /// Holds the result of FormatSizeFromByte, pairing the rounded value with the unit it is
    /// expressed in.
    /// </summary>
    public class SizeUnit
    {
        public MathExt.FormatFileSizeUnit Unit { get; set; }
        public double Size { get; set; }
    }
}
