/*
 * Draws a dark, semi-transparent box at a given point with white text centered on one line. The
 * box height is fixed, and its width grows with the text but never drops below a DPI-scaled
 * minimum.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
    public class SizeIndicator
    {
        public static readonly int WIDTH = DpiProcessor.GetScaledValue(80, ScaleXY.X);
        public static readonly int HEIGHT = DpiProcessor.GetScaledValue(20, ScaleXY.Y);
        Brush bkgBrush = new SolidBrush(Color.FromArgb(192, 51, 51, 51));
        StringFormat sizeTextFormat = new StringFormat(StringFormatFlags.NoWrap | StringFormatFlags.NoClip);
        public SizeIndicator()
        {
            sizeTextFormat.Alignment = StringAlignment.Center;
            sizeTextFormat.LineAlignment = StringAlignment.Center;
        }

        public void Draw(Graphics graphics, Point position, string strText)
        {
            // Null or empty text draws nothing, not even the background.
            if (string.IsNullOrEmpty(strText))
            {
                return;
            }

            Font fontText = Fonts.Font12;
            // NoWrap keeps the text on a single line, so only the measured width matters.
            SizeF size = graphics.MeasureString(strText, fontText, 10000, sizeTextFormat);
            // One font line height is added as side padding. For example, 50 measured plus a
            // height of 16 gives 66.
            int w = (int)(size.Width + fontText.GetHeight());
            if (w < WIDTH)
            {
                w = WIDTH;
            }
            Rectangle rect = new Rectangle(position.X, position.Y, w, HEIGHT);
            graphics.FillRectangle(bkgBrush, rect);
            graphics.DrawString(strText, Fonts.Font12, Brushes.White, rect, sizeTextFormat);
        }
    }
}
