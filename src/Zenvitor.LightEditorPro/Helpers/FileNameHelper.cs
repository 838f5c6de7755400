/*
 * Builds base file names from one of several rules: a running counter, a timestamp, a prefixed
 * timestamp, or a user pattern with % tokens. It also strips characters that are not allowed in
 * names. All rules share one process-wide counter guarded by a lock. The pattern lives in a static
 * field that is set through Pattern before GenerateFileName is called with the Pattern rule. Any
 * exception during generation is logged, and a fixed name is returned instead.
 */
using log4net;
using System;
using System.Linq;
using System.Text;

namespace Zenvitor.LightEditorPro.Helpers
{
    public class FileNameHelper
    {
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(FileNameHelper));

        /// <summary>
        /// The Number rule and the %c token both draw from this one sequence; it starts at 0, so
        /// the first value handed out is 1.
        /// </summary>
        private static int indexNum = 0;
        private static object indexNumMutex = new object();

        private static string pattern;

        //Support Pattern, eg: crop-%Y%M%D%h%m%s-%c
        //%Y 4-bit-num of current year
        //%M 2-bit-num of current month
        //%D 2-bit-num of current day
        //%h 2-bit-num of current hour
        //%m 2-bit-num of current minute
        //%s 2-bit-num of current second
        //%c increment number
        public static string Pattern
        {
            get { return pattern; }
            set
            {
                // Null or empty values are ignored, so once a pattern is set it can be replaced
                // but not cleared through this setter.
                if (!string.IsNullOrEmpty(value))
                {
                    pattern = value;
                }
            }
        }

        public static string FileNameErrorChars
        {
            get { return @"/\:,*?""<>|"; }
        }

        /// <summary>
        /// Any FileNameRule value other than Number, Datetime and Pattern falls to the default
        /// branch, which yields the prefixed timestamp.
        /// </summary>
        public static string GenerateFileName(FileNameRule fileNameRule)
        {
            try
            {
                switch (fileNameRule)
                {
                    case FileNameRule.Number:
                        return GetIndexNum().ToString();
                    case FileNameRule.Datetime:
                        return GenerateDateTimeFileName();
                    case FileNameRule.Pattern:
                        return GenerateFileNameByPattern();
                    default:
                        return GenerateSimpleFileName();
                }
            }
            catch (Exception ex)
            {
                // Failures are logged with the rule and the message and are answered with a fixed
                // name rather than propagated.
                log.ErrorFormat("Failed to GenerateFileName, {0}, {1}.", fileNameRule.ToString(), ex.Message);
                return "screenshot";
            }
        }

        /// <summary>
        /// Keeps characters in order and drops each one found in FileNameErrorChars, so "a:b?c"
        /// becomes "abc"; null or empty input gives an empty string.
        /// </summary>
        public static string RemoveErrorChars(string str)
        {
            if (string.IsNullOrEmpty(str))
            {
                return "";
            }

            var res = new StringBuilder(str.Length);

            foreach (var i in str.ToCharArray())
            {
                if (FileNameErrorChars.IndexOf(i) == -1)
                {
                    res.Append(i);
                }
            }

            return res.ToString();
        }

        private static int GetIndexNum()
        {
            // The lock makes the increment and the read one step, so concurrent callers never
            // receive the same number.
            lock (indexNumMutex)
            {
                indexNum++;
                return indexNum;
            }
        }

        private static string GenerateSimpleFileName()
        {
            return "screenshot_" + GenerateDateTimeFileName();
        }

        private static string GenerateDateTimeFileName()
        {
            var d = DateTime.Now;
            // Produces eight zero-padded date digits, an underscore and six time digits, so a time
            // of 9:05:07 ends in _090507.
            return string.Format("{0:d4}{1:d2}{2:d2}_{3:d2}{4:d2}{5:d2}", d.Year, d.Month, d.Day, d.Hour, d.Minute, d.Second);
        }

        private static string GenerateFileNameByPattern()
        {
            if (string.IsNullOrEmpty(pattern))
            {
                return GenerateSimpleFileName();
            }

            var fileName = FillPattern();
            return fileName;
        }

        private static string FillPattern()
        {
            var p = pattern;

            bool year = false;
            bool month = false;
            bool day = false;
            bool hour = false;
            bool minute = false;
            bool second = false;
            bool number = false;

            // The loop stops one short of the end because each token needs a following character,
            // so a trailing lone % stays as text; unknown tokens such as %x also stay literal.
            for (int i = 0; i < p.Length - 1; i++)
            {
                if (p[i] == '%')
                {
                    switch (p[i + 1])
                    {
                        case 'Y':
                            year = true;
                            break;
                        case 'M':
                            month = true;
                            break;
                        case 'D':
                            day = true;
                            break;
                        case 'h':
                            hour = true;
                            break;
                        case 'm':
                            minute = true;
                            break;
                        case 's':
                            second = true;
                            break;
                        case 'c':
                            number = true;
                            break;
                    }
                }
            }

            var d = DateTime.Now;

            // String.Replace is ordinal and case-sensitive, which keeps %M (month) apart from %m
            // (minute); the year is not padded, unlike the other fields.
            if (year)
            {
                p = p.Replace("%Y", d.Year.ToString());
            }
            if (month)
            {
                p = p.Replace("%M", string.Format("{0:d2}", d.Month));
            }
            if (day)
            {
                p = p.Replace("%D", string.Format("{0:d2}", d.Day));
            }
            if (hour)
            {
                p = p.Replace("%h", string.Format("{0:d2}", d.Hour));
            }
            if (minute)
            {
                p = p.Replace("%m", string.Format("{0:d2}", d.Minute));
            }
            if (second)
            {
                p = p.Replace("%s", string.Format("{0:d2}", d.Second));
            }
            if (number)
            {
                // GetIndexNum runs once here, so every %c in one pattern gets the same number and
                // the counter advances only when %c appears; for example, the first name from
                // crop-%Y%M%D%h%m%s-%c ends in -1.
                p = p.Replace("%c", GetIndexNum().ToString());
            }

            // The result is not passed through RemoveErrorChars, so any disallowed characters in
            // the pattern remain in the name.
            return p;
        }
    }
}
