/*
 * Renders a small badge to a temporary BMP file and returns its path. The badge holds an optional
 * picture followed by optional text on a translucent black background.
 * CreateGameInnerImageFileDefault caches the path in a static field and reuses it while the file
 * still exists. The picture and text of the first successful call therefore stick until
 * ResetGameInnerImageFilePath clears the cache.
 */
using log4net;
using Newtonsoft.Json.Linq;
using System;
using System.Drawing;
using System.Drawing.Text;
using System.IO;
using System.Security.Cryptography;
using Zenvitor.CommUtilities.Native;
using MColor = System.Drawing.Color;

namespace Zenvitor.LightEditorPro.Helpers
{
    static class GameImageHelper
    {
        public static MColor InGameForeColor { get; } = MColor.White;
        /// <summary>
        /// Alpha 178 of 255 makes the background about 70% opaque black.
        /// </summary>
        public static MColor InGameBackColor { get; } = MColor.FromArgb(178, 0, 0, 0);
        public static int InGameFontSize { get; } = 14;        
        public static String InGameFontFamily { get; } = DrawingFonts.DefaultFontFamily;

        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(GameImageHelper));

        private static string gameInnerImageFilePath = "";

        /// <summary>
        /// 在GameCaptrue开始录制时设定,供录制过程中使用
        /// </summary>
        public static void ResetGameInnerImageFilePath() {
            gameInnerImageFilePath = "";
        }

        public static string CreateGameInnerImageFileDefault(Image img, string text) {
            try {
                // File.Exists returns false for the empty path, so the first call after a reset
                // always renders a new file.
                if (!File.Exists(gameInnerImageFilePath)) {
                    gameInnerImageFilePath = CreateGameInnerImageFile(img, text);
                }
                return gameInnerImageFilePath;
            }
            catch (Exception ex) {
                // On failure the error is logged, an empty string is returned and the cached path
                // is left as it was.
                log.Error("Error in CreateGameInnerImageFile: " + ex.Message);
                return "";
            }
        }

        private static string CreateGameInnerImageFile(Image img, string text)
        {
            // GetTempFileName creates an empty temp file, and the bitmap is written to that name
            // with ".bmp" appended, which is a separate file.
            string path = Path.GetTempFileName()+".bmp";
            // The base size leaves 30 px of margin on the left and right and 4 px above and below
            // the picture.
            int width = 60;
            int height = 8;
            if (img != null)
            {
                width += img.Width;
                height += img.Height;
            }

            Font font = null;
            if (!string.IsNullOrEmpty(text))
            {
                font = new Font(InGameFontFamily, InGameFontSize);
                Size textSize = Size.Empty;
                using (Bitmap b = new Bitmap(2, 2))
                {
                    using (Graphics g = Graphics.FromImage(b))
                    {
                        // Measured on a throwaway 2×2 bitmap with a 1000 px wrap width; e.g. a
                        // 32×32 picture and text measuring 100×20 give width 60+32+10+100 = 202
                        // and height max(40, 28) = 40.
                        textSize = g.MeasureString(text, font, 1000, StrFormat.BothCentered).ToSize();
                    }
                }

                width += 10;
                width += textSize.Width;
                // The height only grows when the text plus 8 px of margin is taller than height,
                // so short text never shrinks it.
                if (height < textSize.Height + 8)
                    height = textSize.Height + 8;

            }

            using (Bitmap bitmap = new Bitmap(width, height))
            {
                using (Graphics g = Graphics.FromImage(bitmap))
                {
                    g.Clear(InGameBackColor);
                    int left = 30;
                    if (img != null)
                    {
                        // The picture is centred vertically, and the text rectangle starts 10 px
                        // after it, e.g. at x = 30+32+10 = 72 in the example above.
                        g.DrawImageUnscaled(img, left, (height - img.Height) / 2);
                        left += img.Width;
                        left += 10;
                    }

                    if (!string.IsNullOrEmpty(text))
                    {
                        using (Brush textBrush = new SolidBrush(InGameForeColor))
                        {
                            g.DrawString(text, font, textBrush, new RectangleF(left, 0, width - left, height), StrFormat.VCenteredHNear);
                        }
                    }
                }
                bitmap.Save(path);
            }
            return path;
        }
    }
}
