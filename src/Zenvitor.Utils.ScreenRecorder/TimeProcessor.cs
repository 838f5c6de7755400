/*
 * Splits elapsed time into hours, minutes and seconds, dropping any part below a second.
 */
namespace Zenvitor.Utils.ScreenRecorder
{
    public static class TimeProcessor
    {
        /// <summary>
        /// 3,723,500 ms gives 3723 s, which is hour 1, minute 2, second 3.
        /// </summary>
        public static void MillisecondToHourMinSec(long millisecond, out long hour, out long minute, out long second)
        {
            long tmpSecond = millisecond / 1000;

            hour = tmpSecond / 3600;

            minute = (tmpSecond % 3600) / 60;

            second = tmpSecond - hour * 3600 - minute * 60;
        }

        /// <summary>
        /// Days fold back into hours, so 90061 gives 25:01:01, and negative input gives an empty
        /// string.
        /// </summary>
        public static string SecondToFormattedTime(int totoalSeconds)
        {
            if (totoalSeconds < 0)
            {
                return "";
            }

            int days = totoalSeconds / 86400;
            totoalSeconds = totoalSeconds - 86400 * days;

            int hour = totoalSeconds / 3600;
            int minute = (totoalSeconds % 3600) / 60;
            int second = totoalSeconds - hour * 3600 - minute * 60;

            return string.Format("{0:d2}:{1:d2}:{2:d2}", days * 24 + hour, minute, second);
        }
    }
}
