using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace Zenvitor.Media.Editing.Extension
{
    public static class CommonExt
    {
        /// <summary>
        /// Fits size into target, keeping its aspect ratio: 1280x720 into 1000x1000 gives
        /// 1000x562.5.
        /// </summary>
        public static Size Scale(this Size size, Size target)
        {
            if (size.IsEmpty || size.Width <= 0 || size.Height <= 0)
            {
                return target;
            }
            double ratio = Math.Min(target.Width / size.Width, target.Height / size.Height);
            return new Size(size.Width * ratio, size.Height * ratio);
        }

        /// <summary>
        /// Shrinks size to fit within max; a size that already fits is kept.
        /// </summary>
        public static Size ShrinkToFit(Size size, Size max)
        {
            if (size.Width <= max.Width && size.Height <= max.Height)
            {
                return size;
            }
            return size.Scale(max);
        }

        public static Size ReverseSize(this Size size)
        {
            return new Size(size.Height, size.Width);
        }

        /// <summary>
        /// Milliseconds as an SRT time, e.g. 3723004 gives "01:02:03,004".
        /// </summary>
        public static string Tohhmmssfff(this long milliseconds)
        {
            var time = TimeSpan.FromMilliseconds(milliseconds);
            return string.Format("{0:00}:{1:00}:{2:00},{3:000}", (int)time.TotalHours, time.Minutes, time.Seconds, time.Milliseconds);
        }

        /// <summary>
        /// Loads an image file without keeping it open; null when the file is missing or unreadable.
        /// </summary>
        public static ImageSource GetThumImage(this string path)
        {
            if (!File.Exists(path))
            {
                return null;
            }
            try
            {
                var image = new BitmapImage();
                image.BeginInit();
                image.CacheOption = BitmapCacheOption.OnLoad;
                image.UriSource = new Uri(path);
                image.EndInit();
                image.Freeze();
                return image;
            }
            catch (Exception ex)
            {
                Log.Error("GetThumImage " + path + ": " + ex.Message);
                return null;
            }
        }

        public static void ForEach<T>(this IEnumerable<T> items, Action<T> action)
        {
            foreach (var item in items)
            {
                action(item);
            }
        }
    }
}
