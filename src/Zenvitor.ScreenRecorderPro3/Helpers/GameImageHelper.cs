/*
 * Renders an optional image and optional text side by side on a translucent black strip, saves the
 * result to a temporary file and hands back its path. CreateGameInnerImageFileDefault caches that
 * path and reuses the file while it exists. ResetGameInnerImageFilePath clears the cache so the
 * next call renders again.
 */
using System;
using System.Drawing;
using System.IO;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class GameImageHelper
    {
        private static ILog log = LogManager.GetLogger(typeof(GameImageHelper));

        static string gameInnerImageFilePath = "";

        public static void ResetGameInnerImageFilePath()
        {
            gameInnerImageFilePath = "";
        }

        public static Color InGameForeColor { get; } = Color.White;

        /// <summary>
        /// Alpha 178 of 255 makes the black background about 70 percent opaque.
        /// </summary>
        public static Color InGameBackColor { get; } = Color.FromArgb(178, 0, 0, 0);

        public static int InGameFontSize { get; } = 14;

        public static string InGameFontFamily { get; } = DrawingFonts.DefaultFontFamily;

        public static string CreateGameInnerImageFileDefault(System.Drawing.Image img,string text)
        {
            try
            {
                // While the cached file exists, the img and text arguments are ignored, so new
                // content needs ResetGameInnerImageFilePath first. On the first call no file
                // exists yet, so the image is rendered.
                if (!File.Exists(gameInnerImageFilePath))
                {
                    gameInnerImageFilePath = CreateGameInnerImageFile(img,text);
                }

                return gameInnerImageFilePath;
            }
            catch (Exception ex)
            {
                log.Error("Error in CreateGameInnerImageFile: " + ex.Message);
            }

            // Reached only after an exception, which leaves the earlier cached path in place.
            return "";
        }

        private static string CreateGameInnerImageFile(Image img, string text)
        {
            string filePath = System.IO.Path.GetTempFileName() + ".bmp";
            // The base size gives 30 px side margins and 4 px top and bottom. With a 32x32 image
            // and text measuring 100x20, cx = 60+32+10+100 = 202 and cy = max(8+32, 20+8) = 40.
            int cx = 60;
            int cy = 8;

            if (img != null)
            {
                cx += img.Width;
                cy += img.Height;
            }

            Font font = null;

            if (!string.IsNullOrEmpty(text))
            {
                font = new Font(InGameFontFamily, InGameFontSize);

                Size size = Size.Empty;

                using (var bmp = new Bitmap(2, 2))
                {
                    using (var g = Graphics.FromImage(bmp))
                    {
                        // The 2x2 scratch bitmap only supplies a Graphics to measure with; text
                        // wraps at 1000 px.
                        size = g.MeasureString(text, font, 1000, Drawing.StrFormat.BothCentered).ToSize();
                    }
                }

                cx += 10;
                cx += size.Width;

                // Grows the height so tall text fits: text 30 px high raises cy to at least 38.
                if (cy < size.Height + 8)
                    cy = size.Height + 8;
            }

            using (var bmp = new Bitmap(cx, cy))
            {
                using (var g = Graphics.FromImage(bmp))
                {
                    g.Clear(InGameBackColor);

                    int left = 30;
                    if (img != null)
                    {
                        // Centres the image vertically. In the example above it lands at (30, 4),
                        // and the text box then starts at x = 72 with width 130.
                        g.DrawImageUnscaled(img, left, (cy - img.Height) / 2);
                        left += img.Width;
                        left += 10;
                    }

                    if (!string.IsNullOrEmpty(text))
                    {
                        using (var brush = new SolidBrush(InGameForeColor))
                        {
                            g.DrawString(text, font, brush, new RectangleF(left, 0, (cx - left), cy),
                                Drawing.StrFormat.VCenteredHNear);
                        }
                    }
                }

                bmp.Save(filePath);
            }

            return filePath;
        }
    }
}
