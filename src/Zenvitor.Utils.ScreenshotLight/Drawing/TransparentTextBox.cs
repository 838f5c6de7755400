using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// The edit box of a text element. Its text is drawn onto the image by DrawContent (without
    /// the box) or DrawContentWithBackground (over the given part of a bitmap).
    /// </summary>
    internal class TransparentTextBox : TextBox
    {
        public TransparentTextBox()
        {
            Multiline = true;
            BorderStyle = BorderStyle.None;
            WordWrap = false;
        }

        public Size MinSize { get; set; }

        public Size MaxSize { get; set; }

        public void DrawContent(Graphics graphics, Rectangle destRect)
        {
            TextRenderer.DrawText(graphics, Text, Font, destRect, ForeColor, TextFormatFlags.NoPadding | TextFormatFlags.TextBoxControl);
        }

        public void DrawContentWithBackground(Graphics graphics, Rectangle destRect, Bitmap background, Rectangle srcRect)
        {
            graphics.DrawImage(background, destRect, srcRect, GraphicsUnit.Pixel);
            DrawContent(graphics, destRect);
        }
    }
}
