/*
 * Holds the texts, fonts, background paths and output size for a video's opening and closing title
 * cards, and turns them into image files. SaveImageFile checks HasHeadImage and HasTailImage and
 * draws each card through GetHeadImage or GetTailImage. It writes each result to a temporary file
 * whose path replaces HeadImagePath or TailImagePath. ImageSize must be set first, because it
 * fixes both the drawn size and the saved size.
 */
using System;
using System.Text;
using System.Drawing.Text;
using System.Drawing;
using System.IO;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Properties;

namespace Zenvitor.ScreenRecorderPro3.Models.EditImp
{
    class EditInfo
    {
        public string HeadImagePath { get; set; }

        public string TailImagePath { get; set; }

        public string HeadImageTitleStr { get; set; }

        public string HeadImageSubTitleStr { get; set; }

        public string TailImageTitleStr { get; set; }

        public string TailImageSubTitleStr { get; set; }

        public FontFamily HeadFontFamily { get; set; }

        public FontFamily TailFontFamily { get; set; }

        public System.Windows.Size ImageSize { get; set; }

        public bool HasHeadImage
        {
            // A head card exists when either text line is non-empty or the chosen background file
            // exists on disk.
            get { return !string.IsNullOrEmpty(HeadImageTitleStr) || !string.IsNullOrEmpty(HeadImageSubTitleStr) || File.Exists(HeadBackImagePath); }
        }

        public bool HasTailImage
        {
            get { return !string.IsNullOrEmpty(TailImageTitleStr) || !string.IsNullOrEmpty(TailImageSubTitleStr) || File.Exists(TailBackImagePath); }
        }

        public string HeadBackImagePath { get; set; } = "";

        public string TailBackImagePath { get; set; } = "";

        public string FormatTitleText(string title, int formatInt)
        {
            // Drops one trailing character at a time until the title's byte length under
            // Encoding.Default is at most 18, so characters taking several bytes use up the limit
            // faster. For example, a 20-letter ASCII title is cut to its first 18 letters, and an
            // empty title comes back unchanged.
            int byteNum = Encoding.Default.GetBytes(title).Length;
            string result = title;
            while (byteNum > 18)
            {
                result = result.Substring(0, result.Length - 1);
                byteNum = Encoding.Default.GetBytes(result).Length;
            }
            return result;
        }

        public EditInfo()
        {
        }

        public EditInfo(EditInfo ei)
        {
            // A null source gives empty strings for every text and path and leaves ImageSize at
            // its default. The font families are not copied in either branch.
            if (ei != null)
            {
                HeadImagePath = ei.HeadImagePath;
                TailImagePath = ei.TailImagePath;
                HeadImageTitleStr = ei.HeadImageTitleStr;
                HeadImageSubTitleStr = ei.HeadImageSubTitleStr;
                TailImageTitleStr = ei.TailImageTitleStr;
                TailImageSubTitleStr = ei.TailImageSubTitleStr;
                ImageSize = ei.ImageSize;
                HeadBackImagePath = ei.HeadBackImagePath;
                TailBackImagePath = ei.TailBackImagePath;
            }
            else
            {
                HeadImagePath = "";
                TailImagePath = "";
                HeadImageTitleStr = "";
                HeadImageSubTitleStr = "";
                TailImageTitleStr = "";
                TailImageSubTitleStr = "";

                HeadBackImagePath = "";
                TailBackImagePath = "";
            }
        }

        //创建视频封面
        //编辑内容存放在磁盘上，编辑时使用
        public bool SaveImageFile()
        {
            // With no card, the path is cleared; when drawing returns null, the previous path is
            // kept. A head card that fails to save returns false before the tail card is looked
            // at.
            if (HasHeadImage)
            {
                // The double width and height of ImageSize are truncated to whole pixels here and
                // when saving, so 1279.6 becomes 1279.
                var img = GetHeadImage(new Size((int)ImageSize.Width, (int)ImageSize.Height));

                if (img != null)
                {
                    HeadImagePath = ImageHelper.SaveLetterboxedImageToTempFile(img, (int)ImageSize.Width, (int)ImageSize.Height, null, Rectangle.Empty);//图片保存到临时路径
                    // Returns false when the saved path comes back null or empty.
                    if (!string.IsNullOrEmpty(HeadImagePath) == false)
                        return false;
                }
            }
            else
                HeadImagePath = "";

            if (HasTailImage)
            {
                var img = GetTailImage(new Size((int)ImageSize.Width, (int)ImageSize.Height));

                if (img != null)
                {
                    TailImagePath = ImageHelper.SaveLetterboxedImageToTempFile(img, (int)ImageSize.Width, (int)ImageSize.Height, null, Rectangle.Empty);//图片保存到临时路径
                    if (!string.IsNullOrEmpty(TailImagePath) == false)
                        return false;
                }
            }
            else
                TailImagePath = "";

            return true;
        }

        private System.Drawing.Image GetHeadImage(Size screenSize)
        {
            // Starts from the bundled background resource and swaps in the user's background only
            // if that file exists.
            var bgImage = new Bitmap(Resources.videoBg);
            if (File.Exists(HeadBackImagePath))
            {
                bgImage = new Bitmap(HeadBackImagePath);
            }
            bool isImportFont;
            Font headFont;
            Font subHeadFont;
            // A font family that cannot build a font, such as a null HeadFontFamily, lands in the
            // catch. The catch uses the system caption font's family in its default style and
            // passes isImportFont as true to the image helper.
            try
            {
                headFont = new Font(HeadFontFamily, 134, FontStyle.Bold, GraphicsUnit.Pixel);
                subHeadFont = new Font(HeadFontFamily, 50, FontStyle.Regular, GraphicsUnit.Pixel);
                isImportFont = false;
            }
            catch
            {
                string fontName = SystemFonts.CaptionFont.FontFamily.Name;
                headFont = new Font(fontName, 134, GraphicsUnit.Pixel);
                subHeadFont = new Font(fontName, 50, GraphicsUnit.Pixel);
                isImportFont = true;
            }

            return ImageHelper.CreatTitleAndCreditsImage(screenSize, bgImage, HeadImageTitleStr, HeadImageSubTitleStr, headFont, subHeadFont, isImportFont);
        }

        private System.Drawing.Image GetTailImage(Size screenSize)
        {
            // Mirrors GetHeadImage, using the tail background, tail texts and TailFontFamily with
            // the same 134 and 50 pixel sizes.
            var bgImage = new Bitmap(Resources.videoBg);
            if (File.Exists(TailBackImagePath))
            {
                bgImage = new Bitmap(TailBackImagePath);
            }

            bool isImportFont;
            Font headFont;
            Font subHeadFont;
            try
            {
                headFont = new Font(TailFontFamily, 134, FontStyle.Bold, GraphicsUnit.Pixel);
                subHeadFont = new Font(TailFontFamily, 50, FontStyle.Regular, GraphicsUnit.Pixel);
                isImportFont = false;
            }
            catch (Exception)
            {
                string fontName = SystemFonts.CaptionFont.FontFamily.Name;
                headFont = new Font(fontName, 134, GraphicsUnit.Pixel);
                subHeadFont = new Font(fontName, 50, GraphicsUnit.Pixel);
                isImportFont = true;
            }


            return ImageHelper.CreatTitleAndCreditsImage(screenSize, bgImage, TailImageTitleStr, TailImageSubTitleStr, headFont, subHeadFont, isImportFont);
        }

        private Rectangle CalcWatermarkImageBounds(Image image)
        {
            Size imgSize = image.Size;
            // Fits the image into a box at the top right with a 14 pixel margin. The width starts
            // as a fifth of a frame wider than 360, as 140 for one wider than 180, and otherwise
            // as the frame width less 14. The height then follows the aspect ratio and is capped
            // at half the frame height. For a 1920x1080 frame and a 400x200 image, the box is 384
            // by 192 at x 1522, y 14.
            float ratio = (float)imgSize.Width / imgSize.Height;//长宽比
            int controlWidth = (int)ImageSize.Width - 14;
            if (ImageSize.Width > 360)
            {
                controlWidth = (int)ImageSize.Width / 5;
            }
            else if (ImageSize.Width > 180)
            {
                controlWidth = 140;
            }

            int controlHeight = (int)(controlWidth / ratio);
            if (controlHeight > ImageSize.Height / 2)
            {
                controlHeight = (int)ImageSize.Height / 2;
                controlWidth = (int)(controlHeight * ratio);
            }
            // The image is disposed here, so the caller must not use it after this call.
            image.Dispose();
            return new Rectangle((int)ImageSize.Width - 14 - controlWidth, 14, controlWidth, controlHeight);
        }
    }
}
