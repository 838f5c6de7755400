/*
 * Parses a size from text and reads a file's length, returning Size.Empty or 0 instead of
 * throwing.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Drawing;
using Zenvitor.ScreenRecorderPro3.Models;

using log4net;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class SizeHelper
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(SizeHelper));

        /// <summary>
        /// Known size names are tried first. Otherwise the first "digits x digits" run is used, so
        /// "Custom 1280x720 (HD)" gives 1280 by 720. "1280 x 720" with spaces, an uppercase X, or
        /// digits too large for int give Size.Empty.
        /// </summary>
        public static Size GetSizeFromText(string sizeText)
        {
            if (SizeInfo.GetFromKnownSizes(sizeText, out Size size))
            {
                return size;
            }
            if(!string.IsNullOrEmpty(sizeText))
            {
                Regex regex = new Regex(@"\d+x\d+", RegexOptions.Compiled);
                var matches = regex.Matches(sizeText);
                if(matches.Count > 0)
                {
                    var values = matches[0].Value.Split('x');
                    if(values.Length > 1)
                    {
                        if(int.TryParse(values[0], out int width)
                            && int.TryParse(values[1], out int height))
                        {
                            return new Size(width, height);
                        }
                    }
                }
            }
            return Size.Empty;
        }

        /// <summary>
        /// Returns 0 for an empty path, a missing file, or a read failure, so a zero-length file
        /// looks the same as a failure.
        /// </summary>
        public static long GetFileSize(string filePath)
        {
            if(string.IsNullOrEmpty(filePath) || !File.Exists(filePath))
            {
                return 0;
            }
            try
            {
                return new FileInfo(filePath).Length;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while getting file size: {0}, {1}.", filePath, ex.Message);
            }
            return 0;
        }
    }
}
