/*
 * Draws a tip text on a rounded red label beside a reference point, placed by TextAlign.
 * UpdateTextSize measures the text, then pads it by twice the corner radius in width and by 1.5
 * times in height, and runs in Draw while needUpdateSize is set. The label is drawn only when its
 * top-left and bottom-right corners both lie inside Bounds. Bounds starts empty, so nothing
 * appears until it is set.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.Utils.ScreenshotLight.Drawing {
    /// <summary>
    /// 表示截图提示文字
    /// </summary>
    internal class CaptureTips {
        /// <summary>
        /// 提示框填充区域
        /// </summary>
        public Rectangle Bounds { get; set; }

        public TextAlignment TextAlign { get; set; }

        private System.Drawing.Font textFont = Fonts.FixedFont12;
        private System.Drawing.Brush backgroundBrush = new SolidBrush(System.Drawing.Color.FromArgb(255, 62, 62));
        System.Drawing.StringFormat textFormat = new StringFormat(StringFormatFlags.NoWrap);
        private string text = "";
        private Size size = new Size(1, 1);

        private bool needUpdateSize = true;

        readonly int VERTICAL_PADDING = 8;
        readonly int HORIZAL_PADDING = 8;
        readonly int ROUND_RADIUS = 4;
        public CaptureTips(string tipText) {
            Bounds = Rectangle.Empty;
            TextAlign = TextAlignment.LeftTop;
            textFormat.Alignment = StringAlignment.Center;
            textFormat.LineAlignment = StringAlignment.Center;
            text = tipText;
        }

        public void Draw(System.Drawing.Graphics graphics, Point position) {
            // An empty or null tip text draws nothing.
            if (string.IsNullOrEmpty(text) || textFormat == null) {
                return;
            }

            // The graphics container keeps the smoothing change from reaching the caller's later
            // drawing.
            var save = graphics.BeginContainer();
            graphics.SmoothingMode = SmoothingMode.HighQuality;

            if (needUpdateSize) {
                UpdateTextSize(graphics);
            }

            var imgPoint = GetLocation(position);
            if (Bounds.Contains(imgPoint)) {
                // The label is drawn whole or not at all; it is never clipped at the edge of
                // Bounds.
                if (Bounds.Contains(imgPoint.X + size.Width, imgPoint.Y + size.Height)) {
                    graphics.FillPath(backgroundBrush, RoundedRectangle.Create2(imgPoint.X, imgPoint.Y, size.Width, size.Height, ROUND_RADIUS));
                    graphics.DrawString(text, textFont, Brushes.White, new RectangleF(imgPoint, size), textFormat);
                }
            }

            graphics.EndContainer(save);
        }

        private void UpdateTextSize(System.Drawing.Graphics graphics) {
            // Measurement is limited to Bounds.Width, and with NoWrap the text stays on one line.
            var textSize = graphics.MeasureString(text, textFont, this.Bounds.Width, textFormat);
            textSize.Width += ROUND_RADIUS * 2;
            // For example, a measured 80x16 text becomes a label of 88x24.
            textSize.Height *= 1.5f;
            size = textSize.ToSize();
        }

        /// <summary>
        /// Each case offsets the label 8 pixels from the point in both directions. For example,
        /// with the default LeftTop, a point (200,100) and a size of 88x24, the label's corner is
        /// at (104,68).
        /// </summary>
        private Point GetLocation(Point refPoint) {
            switch (TextAlign) {
                case TextAlignment.RightTop:
                    return new Point(refPoint.X + HORIZAL_PADDING, refPoint.Y - VERTICAL_PADDING - size.Height);
                case TextAlignment.LeftBottom:
                    return new Point(refPoint.X - HORIZAL_PADDING - size.Width, refPoint.Y + VERTICAL_PADDING);
                case TextAlignment.RightBottom:
                    return new Point(refPoint.X + HORIZAL_PADDING, refPoint.Y + VERTICAL_PADDING);
                default:
                    return new Point(refPoint.X - HORIZAL_PADDING - size.Width, refPoint.Y - VERTICAL_PADDING - size.Height);
            }
        }

        public enum TextAlignment {
            LeftTop,
            RightTop,
            LeftBottom,
            RightBottom,
        }
    }
}
