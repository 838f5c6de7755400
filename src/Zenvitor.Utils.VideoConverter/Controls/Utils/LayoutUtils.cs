using System;
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Controls.Utils
{
    /// <summary>
    /// Where a button draws its image and text.
    /// </summary>
    internal class LayoutData
    {
        public Rectangle imageBounds;
        public Rectangle textBounds;
        public LayoutOptions options;
    }

    /// <summary>
    /// The button layout of Windows Forms, cut down to what the image buttons use: the image and
    /// the text are placed by ImageAlign, TextAlign and TextImageRelation inside the client area
    /// less border, padding and the reserved margin.
    /// </summary>
    internal class LayoutOptions
    {
        public Rectangle client;
        public Padding padding;
        public Padding paddingReserved;
        public int borderSize;
        public int paddingSize;
        public bool focusOddEvenFixup;
        public bool textOffset;
        public bool shadowedText;
        public Size imageSize;
        public ContentAlignment imageAlign;
        public ContentAlignment textAlign;
        public TextImageRelation textImageRelation;
        public string text;
        public Font font;
        public bool rightToLeft;

        public static LayoutOptions CommonLayout(ButtonBase button, string text)
        {
            return new LayoutOptions
            {
                client = button.ClientRectangle,
                padding = button.Padding,
                imageSize = button.Image?.Size ?? Size.Empty,
                imageAlign = button.ImageAlign,
                textAlign = button.TextAlign,
                textImageRelation = button.TextImageRelation,
                text = text ?? button.Text,
                font = button.Font,
                rightToLeft = button.RightToLeft == RightToLeft.Yes
            };
        }

        /// <summary>
        /// A new format for the text alignment; the caller disposes it.
        /// </summary>
        public StringFormat StringFormat
        {
            get
            {
                var format = new StringFormat { Alignment = Horizontal(textAlign), LineAlignment = Vertical(textAlign), HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.Show };
                if (rightToLeft) format.FormatFlags |= StringFormatFlags.DirectionRightToLeft;
                return format;
            }
        }

        public LayoutData Layout()
        {
            var content = LayoutUtils.DeflateRect(LayoutUtils.DeflateRect(client, padding), paddingReserved);
            content.Inflate(-(borderSize + paddingSize), -(borderSize + paddingSize));
            var textSize = string.IsNullOrEmpty(text) ? Size.Empty : TextRenderer.MeasureText(text, font);
            Rectangle imageArea = content, textArea = content;
            if (!imageSize.IsEmpty && !textSize.IsEmpty)
            {
                switch (textImageRelation)
                {
                    case TextImageRelation.ImageBeforeText:
                    case TextImageRelation.TextBeforeImage:
                        var imageFirst = textImageRelation == TextImageRelation.ImageBeforeText;
                        var width = Math.Min(content.Width, imageSize.Width + textSize.Width);
                        var left = Horizontal(textAlign) == StringAlignment.Center ? content.Left + (content.Width - width) / 2 : Horizontal(textAlign) == StringAlignment.Far ? content.Right - width : content.Left;
                        imageArea = new Rectangle(imageFirst ? left : left + width - imageSize.Width, content.Top, imageSize.Width, content.Height);
                        textArea = new Rectangle(imageFirst ? imageArea.Right : left, content.Top, Math.Max(0, width - imageSize.Width), content.Height);
                        break;
                    case TextImageRelation.ImageAboveText:
                    case TextImageRelation.TextAboveImage:
                        var imageTop = textImageRelation == TextImageRelation.ImageAboveText;
                        var height = Math.Min(content.Height, imageSize.Height + textSize.Height);
                        var top = content.Top + (content.Height - height) / 2;
                        imageArea = new Rectangle(content.Left, imageTop ? top : top + height - imageSize.Height, content.Width, imageSize.Height);
                        textArea = new Rectangle(content.Left, imageTop ? imageArea.Bottom : top, content.Width, Math.Max(0, height - imageSize.Height));
                        break;
                }
            }
            return new LayoutData
            {
                imageBounds = imageSize.IsEmpty ? Rectangle.Empty : Align(imageSize, imageArea, imageAlign),
                textBounds = textSize.IsEmpty ? Rectangle.Empty : textArea,
                options = this
            };
        }

        private static Rectangle Align(Size size, Rectangle area, ContentAlignment alignment)
        {
            var x = Horizontal(alignment) == StringAlignment.Near ? area.Left : Horizontal(alignment) == StringAlignment.Far ? area.Right - size.Width : area.Left + (area.Width - size.Width) / 2;
            var y = Vertical(alignment) == StringAlignment.Near ? area.Top : Vertical(alignment) == StringAlignment.Far ? area.Bottom - size.Height : area.Top + (area.Height - size.Height) / 2;
            return new Rectangle(new Point(x, y), size);
        }

        private static StringAlignment Horizontal(ContentAlignment alignment) =>
            (alignment & (ContentAlignment.TopLeft | ContentAlignment.MiddleLeft | ContentAlignment.BottomLeft)) != 0 ? StringAlignment.Near :
            (alignment & (ContentAlignment.TopRight | ContentAlignment.MiddleRight | ContentAlignment.BottomRight)) != 0 ? StringAlignment.Far : StringAlignment.Center;

        private static StringAlignment Vertical(ContentAlignment alignment) =>
            (alignment & (ContentAlignment.TopLeft | ContentAlignment.TopCenter | ContentAlignment.TopRight)) != 0 ? StringAlignment.Near :
            (alignment & (ContentAlignment.BottomLeft | ContentAlignment.BottomCenter | ContentAlignment.BottomRight)) != 0 ? StringAlignment.Far : StringAlignment.Center;
    }

    internal static class LayoutUtils
    {
        public static Rectangle DeflateRect(Rectangle rect, Padding padding)
        {
            return new Rectangle(rect.X + padding.Left, rect.Y + padding.Top, Math.Max(0, rect.Width - padding.Horizontal), Math.Max(0, rect.Height - padding.Vertical));
        }
    }
}
