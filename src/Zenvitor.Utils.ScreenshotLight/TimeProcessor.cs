namespace Zenvitor.Utils.ScreenshotLight
{
    static class TimeProcessor
    {
        /// <summary>
        /// Split a millisecond value into hour, minute and second.
        /// </summary>
        public static void MillisecondToHourMinSec(long millisecond, out long hour, out long minute, out long second)
        {
            // Integer division drops the leftover milliseconds, so 1999 becomes 1 second.
            long totalSeconds = millisecond / 1000;

            hour = totalSeconds / 3600;
            minute = (totalSeconds % 3600) / 60;
            // 3725000 ms gives 1 hour, 2 minutes, 5 seconds.
            second = totalSeconds - hour * 3600 - minute * 60;
        }

        /// <summary>
        /// convert time elapse from seconds to "hh:mm:ss", prefixed with days if any
        /// </summary>
        public static string SecondToFormattedTime(long totoalSeconds)
        {
            // Negative input gives an empty string, not a negative time.
            if (totoalSeconds < 0)
                return "";

            long days = totoalSeconds / 86400;
            // After the days are removed, hours stay in 0..23.
            totoalSeconds -= days * 86400;

            long hours = totoalSeconds / 3600;

            long minutes = (totoalSeconds % 3600) / 60;

            long seconds = totoalSeconds - hours * 3600 - minutes * 60;

            // 90061 gives "1.01:01:01"; 3725 gives "01:02:05".
            if (days > 0)
                return string.Format("{0}.{1:d2}:{2:d2}:{3:d2}", days, hours, minutes, seconds);
            else
                return string.Format("{0:d2}:{1:d2}:{2:d2}", hours, minutes, seconds);
        }
    }
}
