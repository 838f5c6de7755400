/*
 * Decides from a file URI's extension whether video controls show. Known video extensions give
 * Visible and known audio extensions give Collapsed. The string must parse as an absolute URI, and
 * its local path supplies the extension, compared in lower case. Anything else returns the string
 * "Unknown".
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    public class MediaFormatConverter : IValueConverter
    {
        // 视频文件扩展名
        private static readonly HashSet<string> VideoExtensions = new HashSet<string> { ".mp4", ".mov", ".m4v", ".webm", ".mkv" };
        // 音频文件扩展名
        private static readonly HashSet<string> AudioExtensions = new HashSet<string> { ".mp3", ".flac", ".wav", ".m4a" };

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is string uriString && !string.IsNullOrWhiteSpace(uriString))
            {
                try
                {
                    // A relative path throws UriFormatException, which is written to the console
                    // before the method falls through to "Unknown".
                    Uri uri = new Uri(uriString);
                    string localPath = uri.LocalPath;
                    string extension = Path.GetExtension(localPath).ToLowerInvariant();

                    if (VideoExtensions.Contains(extension))
                    {
                        return Visibility.Visible;
                    }
                    else if (AudioExtensions.Contains(extension))
                    {
                        return Visibility.Collapsed;
                    }
                }
                catch (UriFormatException ex)
                {
                    Console.WriteLine($"UriFormatException: {ex.Message}");
                }
            }
            // 如果无法解析，返回一个默认值
            return "Unknown";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
