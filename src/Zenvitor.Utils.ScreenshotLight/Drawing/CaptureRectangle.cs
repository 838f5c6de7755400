/*
 * Paints a capture selection by copying the same rectangle of SourceImage onto the graphics, then
 * draws a red frame around it that fades outward. Nothing is drawn when no source image is set.
 */
using System.Drawing;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	/// <summary>
	/// 表示截图选区矩形
	/// </summary>
	internal class CaptureRectangle
	{
		/// <summary>
		/// 截图源，截取框内的截图将从SourceImage中提取
		/// </summary>
		public Image SourceImage { get; set; }

		/// <summary>
		/// 绘制当前矩形
		/// </summary>
		/// <param name="graphics">画布</param>
		/// <param name="drawingRect">矩形区域</param>
		public void Draw(System.Drawing.Graphics graphics, Rectangle drawingRect) {
            if (SourceImage != null) {
                // Source and destination are the same rectangle, so pixels are copied at their own
                // coordinates without scaling.
                graphics.DrawImage(SourceImage, drawingRect, drawingRect, GraphicsUnit.Pixel);
                DrawRectBorder(graphics, drawingRect);
            }
		}

		/// <summary>
		/// 绘制选区外框
		/// 由多层不同透明度的外框组成，突出显示选区
		/// </summary>
		/// <param name="drawRect"></param>
		private void DrawRectBorder(System.Drawing.Graphics graphics, Rectangle drawRect) {
            Rectangle fullRect = drawRect;
            // DrawRectangle covers Width+1 pixels, so the rectangle is shrunk by one first. The
            // first Inflate then puts ring one just outside the selection, and each later ring one
            // pixel further out, 14 rings in all.
            fullRect.Width -= 1;
            fullRect.Height -= 1;

            using (Pen pen = new Pen(System.Drawing.Color.Empty, 1)) {
                for (int i = 0; i < boarderColors.Length; i++) {
                    pen.Color = boarderColors[i];
                    fullRect.Inflate(1, 1);
                    graphics.DrawRectangle(pen, fullRect);
                }
            }
        }

		/// <summary>
		/// 边框颜色
		/// </summary>
        private Color[] boarderColors = new Color[] {
            Color.FromArgb(255, 255, 62, 62),
            Color.FromArgb(189, 255, 62, 62),
            Color.FromArgb(151, 255, 62, 62),
            Color.FromArgb(124, 255, 62, 62),
            Color.FromArgb(103, 255, 62, 62),
            Color.FromArgb(86, 255, 62, 62),
            Color.FromArgb(71, 255, 62, 62),
            Color.FromArgb(59, 255, 62, 62),
            Color.FromArgb(48, 255, 62, 62),
            Color.FromArgb(38, 255, 62, 62),
            Color.FromArgb(29, 255, 62, 62),
            Color.FromArgb(21, 255, 62, 62),
            Color.FromArgb(13, 255, 62, 62),
            Color.FromArgb(6, 255, 62, 62),
        };
	}
}
