using Zenvitor.ScreenRecorderPro3.Utilities;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    /// <summary>The size recorded so far and the free space of the output drive, as the panels show them.</summary>
    static class RecDataSizeConverter
    {
        /// <summary>E.g. "12.5 MB / 40.2 GB".</summary>
        public static string ConvertDataFreeSpace(long dataSize, long freeSpace)
        {
            return string.Format("{0} / {1}", FileSizeFormatter.FormatSizeFromByte(dataSize, 1), FileSizeFormatter.FormatSizeFromByte(freeSpace, 1));
        }
    }
}
