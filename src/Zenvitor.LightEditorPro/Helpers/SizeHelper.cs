/*
 * Turns size text into a System.Drawing.Size, reads a file's length and converts a WPF point to a
 * drawing point. GetSizeFromText first asks SizeInfo.GetFromKnownSizes, then falls back to the
 * first digits-x-digits run in the text. It returns Size.Empty when neither works.
 */
using Zenvitor.LightEditorPro.Models;
using log4net;
using System;
using System.Drawing;
using System.IO;
using System.Text.RegularExpressions;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class SizeHelper
    {
        private static ILog log = LogManager.GetLogger(typeof(SizeHelper));

        public static Size GetSizeFromText(string sizeText)
        {
            Size size;
            if (SizeInfo.GetFromKnownSizes(sizeText, out size))
            {
                return size;
            }

            //自己解析字符串 "750x923"
            if (!string.IsNullOrEmpty(sizeText))
            {
                // Only a lowercase x matches, so "Custom 750x923 px" gives Size(750, 923) while
                // "750X923" gives Size.Empty. A number too large for int fails TryParse and also
                // yields Size.Empty.
                Regex reg = new Regex(@"\d+x\d+", RegexOptions.Compiled);
                var mc = reg.Matches(sizeText);
                if (mc.Count > 0)
                {
                    int curValue = 0;
                    var matchStr = mc[0].Value;
                    string[] Arr = matchStr.Split(new char[] { 'x' });
                    if (Arr.Length > 1 && int.TryParse(Arr[0], out curValue))
                    {
                        int heightValue = 0;
                        if (int.TryParse(Arr[1], out heightValue))
                        {
                            return new Size(curValue, heightValue);
                        }
                    }
                }
            }
            return Size.Empty;
        }

        public static long GetFileSize(string filePath)
        {
            // 0 comes back alike for a missing path, an exception and a genuinely empty file.
            if (string.IsNullOrEmpty(filePath) || !File.Exists(filePath)) return 0;

            try
            {
                var fileInfo = new FileInfo(filePath);
                return fileInfo.Length;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while getting file size: {0}, {1}.", filePath, ex.Message);
            }
            return 0;
        }
        
        public  static System.Drawing.Point ToDrawingPoint(this System.Windows.Point point)
        {
            // The casts truncate toward zero, so (10.7, -2.5) becomes (10, -2).
            return new System.Drawing.Point((int)point.X,(int)point.Y);
        }

    }
}
