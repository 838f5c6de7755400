/*
 * Splits durations into hour, minute and second parts and formats them as zero-padded clock
 * strings, either folding days into the hour field or keeping them as a separate field.
 */
namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class TimeHelper
    {
        /// <summary>
        /// 获取时
        /// </summary>
        public static void MillisecondToHourMinSec(long millisecond, out long hour, out long minute, out long second)
        {
            // Milliseconds are truncated to whole seconds: 3725999 ms gives 3725 s, which splits
            // into 1 h, 2 min, 5 s. Hours are not wrapped at 24.
            long totalSecond = millisecond / 1000;
            hour = totalSecond / 3600; 
            minute = totalSecond % 3600 / 60;
            second = totalSecond - hour * 3600 - minute * 60;
        }

        /// <summary>
        /// 格式化秒为时分秒
        /// </summary>
        public static string SecondToFormattedTime(long totoalSeconds)
        {
            // A negative input gives empty text instead of a formatted time.
            if (totoalSeconds < 0)
            {
                return "";
            }

            long days = totoalSeconds / ((long)60 * 60 * 24);
            totoalSeconds -= ((long)60 * 60 * 24) * days;
            long hours = totoalSeconds / ((long)60 * 60);
            long mins = totoalSeconds % ((long)60 * 60) / 60;
            long seconds = totoalSeconds - hours * ((long)60 * 60) - mins * 60;
            // Days are folded back into the hour field, so 90061 s prints "25:01:01". The d2
            // format is only a minimum width, so 100 hours prints three digits.
            return string.Format("{0:d2}:{1:d2}:{2:d2}", days * 24 + hours, mins, seconds);
        }

        /// <summary>
        /// An int version that keeps days as their own leading field: 90061 s prints "01:01:01:01".
        /// </summary>
        public static string SecondToFormattedTimeAddDay(int totoalSeconds)
        {
            if (totoalSeconds < 0)
            {
                return "";
            }

            int days = totoalSeconds / (60 * 60 * 24);
            totoalSeconds -= (60 * 60 * 24) * days;
            int hours = totoalSeconds / (60 * 60);
            int mins = totoalSeconds % (60 * 60) / 60;
            int seconds = totoalSeconds - hours * (60 * 60) - mins * 60;

            return string.Format("{0:d2}:{1:d2}:{2:d2}:{3:d2}", days, hours, mins, seconds);
        }
    }
}
