namespace Zenvitor.ScreenRecorderPro3.Utilities
{
    /// <summary>File sizes for display and for the size limits (auto stop, auto split).</summary>
    static class FileSizeFormatter
    {
        /// <summary>The size in the largest unit that keeps it at 1 or more, e.g. 1536 gives "1.5 KB".</summary>
        public static string FormatSizeFromByte(long size, int decimals)
        {
            return CommUtilities.Utils.FormatSizeFromByte(size, decimals);
        }

        /// <summary>The size in megabytes.</summary>
        public static double FormatMByteFromByte(long size)
        {
            return size / 1024.0 / 1024.0;
        }
    }
}
