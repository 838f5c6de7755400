/*
 * Splits millisecond or second counts into hours, minutes and seconds, and formats second counts
 * as colon-separated, zero-padded strings.
 */
using System;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class TimeHelper
    {
        /// <summary>
        /// 换算时间
        /// </summary>
        /// <param name="millisecond">毫秒</param>
        /// <param name="hour">换算后的小时数</param>
        /// <param name="minute">换算后的分钟数</param>
        /// <param name="second">换算后的秒</param>
        public static void MillisecondToHourMinSec(long millisecond, out long hour, out long minute, out long second)
        {
            // Integer division drops leftover milliseconds; 3,723,999 ms gives s = 3723, so hour
            // 1, minute 2, second 3.
            long s = millisecond / 1000;
            hour = s / 3600;
            minute = (s % 3600) / 60;
            second = s - (hour * 3600 + minute * 60);
        }

        public static string SecondToFormattedTime(long totoalSeconds)
        {
            // Negative input yields an empty string instead of a formatted time.
            if (totoalSeconds < 0)
            {
                return "";
            }

            long day = totoalSeconds / (24 * 3600);

            totoalSeconds -= day * 24 * 3600;

            long hour = totoalSeconds / 3600;
            long minute = (totoalSeconds % 3600) / 60;
            long seconds = totoalSeconds - (hour * 3600 + minute * 60);

            // Days are folded back into the hour field, so hours can exceed 23: 90061 seconds
            // gives day 1, with 3661 s left, which prints as "25:01:01".
            return String.Format("{0:d2}:{1:d2}:{2:d2}", day * 24 + hour, minute, seconds);

        }

        public static string SecondToFormattedTimeAddDay(int totoalSeconds)
        {
            if (totoalSeconds < 0)
            {
                return "";
            }

            int day = totoalSeconds / (24 * 3600);

            totoalSeconds -= day * 24 * 3600;

            int hour = totoalSeconds / 3600;
            int minute = (totoalSeconds % 3600) / 60;
            int seconds = totoalSeconds - (hour * 3600 + minute * 60);

            // Days get a field of their own here: 90061 seconds prints as "01:01:01:01".
            return String.Format("{0:d2}:{1:d2}:{2:d2}:{3:d2}", day, hour, minute, seconds);

        }

    }
}
