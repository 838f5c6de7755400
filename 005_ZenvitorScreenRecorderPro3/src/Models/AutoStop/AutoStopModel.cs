using System.Windows;
using Zenvitor.ScreenRecorderPro3.Utilities;

namespace Zenvitor.ScreenRecorderPro3.Models.AutoStop
{
    /// <summary>
    /// Carries no state. Its static rules say when a recording stops on its own
    /// (UIRecOptions.OnRecRecording) and when it is split into a new part (RecordManager).
    /// </summary>
    class AutoStopModel
    {
        public AutoStopModel()
        {
            
        }

        /// <summary>
        /// A one-off stop timer (stopTimerOn, from the float toolbar) goes first; otherwise the
        /// AutoStopRecord setting: 0 never, 1 after autoStopSeconds, 2 at autoStopSizeMB megabytes.
        /// </summary>
        public static bool ReachedAutoStop(bool stopTimerOn, int stopTimerSeconds, int autoStopMode, int autoStopSeconds, int autoStopSizeMB, long recSeconds, long recBytes)
        {
            if (stopTimerOn)
            {
                return recSeconds >= stopTimerSeconds;
            }

            switch (autoStopMode)
            {
                case 1:
                    return recSeconds >= autoStopSeconds;
                case 2:
                    // Size auto-stop compares megabytes against AutoStopFileSize.
                    return FileSizeFormatter.FormatMByteFromByte(recBytes) >= autoStopSizeMB;
                default:
                    return false;
            }
        }

        /// <summary>
        /// The AutoCutRecord setting (AppSettings.AutoCutRecordOption): StopByTimer starts a new
        /// part after autoCutMinutes minutes of the current one, StopBySize at autoCutSizeMB
        /// megabytes of it; None never.
        /// </summary>
        public static bool ReachedAutoCut(int autoCutMode, int autoCutMinutes, int autoCutSizeMB, long partSeconds, long partBytes)
        {
            switch (autoCutMode)
            {
                case (int)AppSettings.AutoCutRecordOption.StopByTimer:
                    return partSeconds >= autoCutMinutes * 60;
                case (int)AppSettings.AutoCutRecordOption.StopBySize:
                    return FileSizeFormatter.FormatMByteFromByte(partBytes) >= autoCutSizeMB;
                default:
                    return false;
            }
        }
    }
}
