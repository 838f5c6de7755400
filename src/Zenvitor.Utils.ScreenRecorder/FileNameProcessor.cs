/*
 * Builds base file names for captures under a chosen naming rule and strips a fixed set of
 * characters from strings. The Number rule and the %c pattern token draw from one shared,
 * lock-guarded counter, and date and time parts come from the local clock at call time. Any
 * exception during generation is logged and replaced by the name screenshot.
 */
using System;
using System.Linq;
using System.Text;

using log4net;

namespace Zenvitor.Utils.ScreenRecorder
{
    class FileNameProcessor
    {
        static ILog log = LogManager.GetLogger(typeof(FileNameProcessor));

        /// <summary>
        /// Starts at 0, so the first number handed out is 1.
        /// </summary>
        static int indexNum = 0;
        static object indexNumMutex = new object();

        /// <summary>
        /// Null until set, and while null or empty the Pattern rule falls back to the simple name.
        /// </summary>
        static string pattern;
        public static string Pattern
        {
            get { return FileNameProcessor.pattern; }
            // Null or empty values are ignored and the previous pattern is kept.
            set
            {
                if (!string.IsNullOrEmpty(value))
                {
                    FileNameProcessor.pattern = value;
                }
            }
        }

        public static string FileNameErrorChars
        {
            get
            {
                return @"/\:,*?""<>|";
            }
        }

        public static string GenerateFileName(FileNameRule fileNameRule = FileNameRule.Simple)
        {
            string fileName;
            try
            {
                switch (fileNameRule)
                {
                    case FileNameRule.Number:
                        fileName = GetIndexNum().ToString();
                        break;
                    case FileNameRule.Datetime:
                        fileName = GenerateDateTimeFileName();
                        break;
                    case FileNameRule.Pattern:
                        fileName = GenerateFileNameByPattern();
                        break;
                    default:
                        fileName = GenerateSimpleFileName();
                        break;
                }
            }
            catch(Exception ex)
            {
                log.ErrorFormat("Failed to GenerateFileName, {0}, {1}.", fileNameRule.ToString(), ex.Message);
                fileName = "screenshot";
            }
            return fileName;
        }

        /// <summary>
        /// Drops every character listed in FileNameErrorChars, comma included, and keeps the rest
        /// in order, so a:b?c,d becomes abcd.
        /// </summary>
        public static string RemoveErrorChars(string str)
        {
            if(string.IsNullOrEmpty(str))
            {
                return "";
            }

            StringBuilder newStr = new StringBuilder(str.Length);
            foreach (char c in str.ToCharArray())
            {
                if (FileNameErrorChars.IndexOf(c) == -1)
                {
                    newStr.Append(c);
                }
            }

            return newStr.ToString();
        }

        private static int GetIndexNum()
        {
            // The lock makes increment and read one step, so concurrent callers never get the same
            // number.
            lock (FileNameProcessor.indexNumMutex)
            {
                return ++indexNum;
            }
        }

        private static string GenerateSimpleFileName()
        {
            return "screenshot_" + GenerateDateTimeFileName();
        }

        /// <summary>
        /// Gives yyyyMMdd_HHmmss on a 24-hour clock, so 9:05:03 in the morning ends in _090503.
        /// </summary>
        private static string GenerateDateTimeFileName()
        {
            DateTime tNow = DateTime.Now;
            return string.Format("{0:d4}{1:d2}{2:d2}_{3:d2}{4:d2}{5:d2}", tNow.Year, tNow.Month, tNow.Day, tNow.Hour, tNow.Minute, tNow.Second);
        }

        private static string GenerateFileNameByPattern()
        {
            if (string.IsNullOrEmpty(pattern))
            {
                return GenerateSimpleFileName();
            }

            return FillPattern();
        }

        /// <summary>
        /// Runs in two passes: it first records which tokens occur, then replaces each one
        /// everywhere. Tokens are case-sensitive, so %M is the month and %m the minute. All %c get
        /// one counter value, so clip_%c_%c with the counter at 4 becomes clip_5_5.
        /// </summary>
        private static string FillPattern()
        {
            string newName = pattern;

            //replace the formatted parts
            //Y Year, M Month, D Day, h Hour, m Minute, s Second, c index
            bool bYear = false, bMonth = false, bDay = false, bHour = false, bMinute = false, bSecond = false, bIndex = false;
            // Stops one short of the end so that newName[i + 1] stays in range, which leaves a
            // trailing % as typed.
            for (int i = 0; i < newName.Length - 1; ++i)
            {
                if (newName[i] == '%')
                {
                    switch (newName[i + 1])
                    {
                        case 'Y':
                            bYear = true;
                            break;
                        case 'M':
                            bMonth = true;
                            break;
                        case 'D':
                            bDay = true;
                            break;
                        case 'h':
                            bHour = true;
                            break;
                        case 'm':
                            bMinute = true;
                            break;
                        case 's':
                            bSecond = true;
                            break;
                        case 'c':
                            bIndex = true;
                            break;
                        default:
                            break;
                    }
                }
            }

            // One timestamp feeds every token so that the parts agree.
            DateTime tNow = DateTime.Now;
            if (bYear)
            {
                newName = newName.Replace("%Y", tNow.Year.ToString());
            }
            if (bMonth)
            {
                newName = newName.Replace("%M", string.Format("{0:d2}", tNow.Month));
            }
            if (bDay)
            {
                newName = newName.Replace("%D", string.Format("{0:d2}", tNow.Day));
            }
            if (bHour)
            {
                newName = newName.Replace("%h", string.Format("{0:d2}", tNow.Hour));
            }
            if (bMinute)
            {
                newName = newName.Replace("%m", string.Format("{0:d2}", tNow.Minute));
            }
            if (bSecond)
            {
                newName = newName.Replace("%s", string.Format("{0:d2}", tNow.Second));
            }
            if (bIndex)
            {
                newName = newName.Replace("%c", GetIndexNum().ToString());
            }

            return newName;
        }
    }
}
