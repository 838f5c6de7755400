/*
 * Paints the selected region of a source image and surrounds it with a fading glow border. The
 * glow is made of 14 one-pixel rings in the base border colour. The first four rings are opaque
 * and the rest step down in alpha from 190 to 10.
 */
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
    public class CaptureRectangle
    {
        /// <summary>
        /// Read once, when the type is first used.
        /// </summary>
        static readonly Color BorderBaseColor = ResMgr.Table.RegionSelectionBorderBaseColor;
        private Color[] boarderColors = new Color[]
			{
				Color.FromArgb(255,BorderBaseColor), // 0%
				Color.FromArgb(255,BorderBaseColor), // 0%
				Color.FromArgb(255,BorderBaseColor), // 0%
				Color.FromArgb(255,BorderBaseColor), // 0%
				Color.FromArgb(190,BorderBaseColor),
				Color.FromArgb(170,BorderBaseColor),
				Color.FromArgb(150,BorderBaseColor),
				Color.FromArgb(130,BorderBaseColor),
				Color.FromArgb(110,BorderBaseColor),
				Color.FromArgb(90,BorderBaseColor),
				Color.FromArgb(70,BorderBaseColor),
				Color.FromArgb(50,BorderBaseColor),
				Color.FromArgb(30,BorderBaseColor),
				Color.FromArgb(10,BorderBaseColor)
			};

        public Image SourceImage
        {
            get;
            set;
        }

        public void Draw(Graphics graphics, Rectangle drawingRect)
        {
            if (this.SourceImage != null)
            {
                // The same rectangle is used as source and target, so the image is copied pixel
                // for pixel without scaling. This assumes the image shares the drawing surface's
                // coordinates.
                graphics.DrawImage(this.SourceImage, drawingRect, drawingRect, GraphicsUnit.Pixel);

                DrawRectBorder(graphics, drawingRect);
            }
        }

        private void DrawRectBorder(Graphics graphics, Rectangle drawingRect)
        {
            var r = drawingRect;
            --r.Width;
            --r.Height;   //画笔画的时候应该是在靠右下角，会侵占区域一个像素,为了显示效果一致避免选区选取后覆盖部分区域，这里做了调整

            using (Pen p = new Pen(Color.Empty))
            {
                // Each ring grows one pixel outward before it is drawn. For drawingRect
                // (0,0,100,100), r becomes (0,0,99,99), and the first ring is (-1,-1,101,101),
                // covering x from -1 to 100, just outside the image.
                for (int i = 0; i < boarderColors.Length; i++)
                {
                    p.Color = boarderColors[i];
                    r.Inflate(1, 1);
                    graphics.DrawRectangle(p, r);
                }
            }
        }
    }
}
