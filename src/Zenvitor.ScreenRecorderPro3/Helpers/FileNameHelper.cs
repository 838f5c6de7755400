/*
 * Builds file names for captures and exports: a numbered, timestamped or user-pattern name, a
 * collision-free export name, or a copy of a string with characters not allowed in file names
 * removed. A process-wide counter, guarded by a lock, feeds both the Number rule and the %c
 * pattern token. They therefore share one sequence, which starts at 1 and resets when the process
 * restarts.
 */
using log4net;
using System;
using System.IO;
using System.Text;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    public class FileNameHelper
    {
        static ILog log = LogManager.GetLogger(typeof(FileNameHelper));

        /// <summary>
        /// The last number handed out; 0 means none has been issued yet.
        /// </summary>
        static int indexNum = 0;
        static object indexNumMutex = new object();
        private static string pattern;
        public static string Pattern
        {
            get { return pattern; }
            // Null or empty values are ignored, so the previous pattern stays in effect.
            set
            {
                if (!string.IsNullOrEmpty(value))
                    pattern = value;
            }
        }

        /// <summary>
        /// Besides the characters Windows rejects in file names, this list also includes the comma,
        /// which RemoveErrorChars removes too.
        /// </summary>
        public static string FileNameErrorChars
        {
            get
            {
                return @"/\:,*?""<>|";
            }
        }

        /// <summary>
        /// Any exception while building the name returns the fixed name screenshot. Rule values not
        /// listed in the switch fall back to the screenshot_ timestamp form.
        /// </summary>
        public static string GenerateFileName(FileNameRule fileNameRule = FileNameRule.Datetime)
        {
            try
            {
                string fileName;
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
                return fileName;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Failed to GenerateFileName, {0}, {1}.", fileNameRule.ToString(), ex.Message);
                return "screenshot";
            }
        }

        /// <summary>
        /// The extension comes from originalPath, or .mp4 when it is empty. With SaveFile, the user
        /// picks the target in a save dialog; cancelling returns an empty string and keeps
        /// ExportSaveDir. Otherwise an empty file is created at OutputSaveDir plus the name, which
        /// requires OutputSaveDir to end with a separator.
        /// </summary>
        public static string GetExportFileName(string type, string originalPath = "", bool SaveFile = true)
        {
            string internalFile = "";
            string ext = ".mp4";
            string path = AppSettings.ExportSaveDir;
            string defaultFileName = "";
            if (!string.IsNullOrEmpty(originalPath))
            {
                ext = Path.GetExtension(originalPath);
            }
            if (type == "Compress")
            {
                string originalFileName = Path.GetFileNameWithoutExtension(originalPath);
                string file = Path.Combine(path, Path.GetFileName(originalPath));
                string tempFileName = "";
                // Tries name (1), name (2) and so on in ExportSaveDir, up to 9999. With clip.mp4
                // and clip (1).mp4 present, the name becomes clip (2). defaultFileName is set
                // before i is incremented, so it matches the file being tested.
                for (int i = 1; i < 10000;)
                {
                    defaultFileName = originalFileName + " (" + i + ")";
                    tempFileName = originalFileName + " (" + i++ + ")" + ext;
                    if (!File.Exists(path + "\\" + tempFileName))
                    {
                        break;
                    }
                }
            }
            else
            {
                // Other types get a yyyyMMdd_HHmmss timestamp with the type appended as a suffix.
                defaultFileName = string.Format("{0:yyyyMMdd_HHmmss}", DateTime.Now) + type;
            }
            if (SaveFile)
            {
                Microsoft.Win32.SaveFileDialog dialog = new Microsoft.Win32.SaveFileDialog();
                dialog.Filter = "export file (*" + ext + ")|*" + ext;
                dialog.InitialDirectory = path;
                dialog.FileName = defaultFileName;
                if (dialog.ShowDialog() == true)
                {
                    internalFile = dialog.FileName;
                    AppSettings.ExportSaveDir = Path.GetDirectoryName(dialog.FileName);
                }
                else
                {
                    internalFile = "";
                }
            }
            else
            {

                string fn = AppSettings.OutputSaveDir + defaultFileName + ext;
                if (!File.Exists(fn))
                {
                    // An empty file is created only when none exists; an existing file is returned
                    // unchanged.
                    File.Create(fn).Close();
                }
                internalFile = fn;
            }
            return internalFile;
        }

        /// <summary>
        /// Drops each character listed in FileNameErrorChars and keeps the rest in order, so
        /// a:b?c,d becomes abcd. A null or empty input gives an empty string.
        /// </summary>
        public static string RemoveErrorChars(string str)
        {
            if (string.IsNullOrEmpty(str))
                return "";
            StringBuilder sb = new StringBuilder(str.Length);
            char[] chars = str.ToCharArray();
            foreach (char ch in chars)
            {
                if (FileNameErrorChars.IndexOf(ch) == -1)
                    sb.Append(ch);
            }
            return sb.ToString();
        }

        private static int GetIndexNum()
        {
            lock (indexNumMutex)
            {
                return ++indexNum;
            }
        }

        private static string GenerateSimpleFileName()
        {
            return "screenshot_" + GenerateDateTimeFileName();
        }

        private static string GenerateDateTimeFileName()
        {
            DateTime now = DateTime.Now;
            // The fields are zero-padded and use a 24-hour clock, so 9:05:07 in the morning
            // produces the time part 090507.
            return string.Format("{0:d4}{1:d2}{2:d2}_{3:d2}{4:d2}{5:d2}", now.Year, now.Month, now.Day, now.Hour, now.Minute, now.Second);
        }

        private static string GenerateFileNameByPattern()
        {
            if (string.IsNullOrEmpty(pattern))
                return GenerateSimpleFileName();
            return FillPattern();
        }

        /// <summary>
        /// A first pass notes which tokens appear, then each found token is replaced everywhere it
        /// occurs. %c draws one number, so several %c in one pattern share it, and drawing it also
        /// advances the Number rule's counter. The scan stops before the last character, so a
        /// trailing lone % stays literal, as do unknown tokens such as %x.
        /// </summary>
        private static string FillPattern()
        {
            string res = pattern;
            bool year = false;
            bool month = false;
            bool day = false;

            bool hour = false;
            bool minute = false;
            bool second = false;

            bool count = false;


            // //遍历所有的%替换符
            for (int i = 0; i < res.Length - 1; ++i)
            {
                if (res[i] == '%')
                {
                    switch (res[i + 1])
                    {
                        case 'Y':
                            year = true;
                            continue;
                        case 'M':
                            month = true;
                            continue;
                        case 'D':
                            day = true;
                            continue;

                        case 'h':
                            hour = true;
                            continue;
                        case 'm':
                            minute = true;
                            continue;
                        case 's':
                            second = true;
                            continue;
                        case 'c':
                            count = true;
                            continue;
                    }
                }
            }

            var now = DateTime.Now;
            if (year)
            {
                // The year is not padded, while month, day, hour, minute and second are two
                // digits. For example, Rec_%h%m_%c at 14:03 with the counter at 2 gives
                // Rec_1403_3.
                res = res.Replace("%Y", now.Year.ToString());
            }

            if (month)
            {
                res = res.Replace("%M", string.Format("{0:d2}", now.Month));
            }

            if (day)
            {
                res = res.Replace("%D", string.Format("{0:d2}", now.Day));
            }

            if (hour)
            {
                res = res.Replace("%h", string.Format("{0:d2}", now.Hour));
            }

            if (minute)
            {
                res = res.Replace("%m", string.Format("{0:d2}", now.Minute));
            }

            if (second)
            {
                res = res.Replace("%s", string.Format("{0:d2}", now.Second));
            }

            if (count)
            {
                res = res.Replace("%c", GetIndexNum().ToString());
            }
            return res;
        }
    }
}
