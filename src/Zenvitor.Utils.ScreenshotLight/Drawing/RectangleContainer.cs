/*
 * Draws a rectangle annotation whose line thickness, dash style, line color, fill flag, fill color
 * and shadow flag are fields registered by the parent-taking constructor; the parameterless
 * constructor registers none. Draw saves the graphics state, switches to high-quality settings,
 * and paints an optional stepped shadow. It then fills, strokes the outline and restores the
 * state. Line thickness is scaled by the ShowScale percentage in both drawing and hit testing.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.Serialization.Formatters.Binary;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	/// <summary>
	/// Description of RectangleContainer.
	/// </summary>
	[Serializable]
	internal class RectangleContainer : DrawableContainer
	{
		
        public RectangleContainer(Surface parent) : base(parent)
		{
			AddField(GetType(), FieldType.LINE_THICKNESS, 2, true);
			AddField(GetType(), FieldType.LINE_STYLE, DashStyle.Solid, true);
			AddField(GetType(), FieldType.LINE_COLOR, Color.Red, true);
			AddField(GetType(), FieldType.FILL, false, true);
			AddField(GetType(), FieldType.FILL_COLOR, Color.Transparent, true);
			AddField(GetType(), FieldType.SHADOW, false, false);
		}

        public RectangleContainer() : base()
        {
        }

        public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm)
        {
            GraphicsState state = graphics.Save();
            SetDrawingProperties(graphics);

            // ShowScale is a percentage: a thickness of 2 at ShowScale 150 becomes 2 * 150 / 100 =
            // 3 pixels.
            float lineThickness = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale / 100.0f;
            Color lineColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
            Color fillColor = GetFieldValueAsColor(FieldType.FILL_COLOR);
            bool shadow = GetFieldValueAsBool(FieldType.SHADOW);
            // A zero thickness or an invisible line color means no outline. This also decides
            // whether the shadow follows the line width or is a 1 pixel trace.
            bool lineVisible = (lineThickness > 0) && lineColor.IsVisible();

            if (shadow) {
                if (lineVisible || fillColor.IsVisible()) {
                    DrawShadow(graphics, lineThickness, lineVisible);
                }
            }

            Rectangle rect = GuiRectangle.GetGuiRectangle(Left, Top, Width, Height);

            bool fill = GetFieldValueAsBool(FieldType.FILL);
            if (fill && fillColor.IsVisible())
            {
                using (Brush brush = new SolidBrush(fillColor))
                {
                    graphics.FillRectangle(brush, rect);
                }
            }

            // The outline is stroked with HighSpeed smoothing, so it is not anti-aliased, unlike
            // the high-quality settings used for the fill.
            graphics.SmoothingMode = SmoothingMode.HighSpeed;
            if (lineVisible)
            {
                using (Pen pen = new Pen(lineColor, lineThickness))
                {
                    pen.DashStyle = GetFieldValueAsDashStyle(FieldType.LINE_STYLE);
                    graphics.DrawRectangle(pen, rect);
                }
            }

            graphics.Restore(state);
        }
		
		public override bool ClickableAt(int x, int y) 
		{
			Rectangle rect = GuiRectangle.GetGuiRectangle(Left, Top, Width, Height);
			bool fill = GetFieldValueAsBool(FieldType.FILL);
			// Filled shapes, and shapes no wider or taller than a gripper, are hit anywhere
			// inside; the rest are hit only near the border.
			if (fill || (Width <= Gripper.SIDE_LENGTH) || (Height <= Gripper.SIDE_LENGTH)) 
			{
				if (rect.Contains(x, y)) 
				{
					return true;
				}
			}
			
			// For rectangles there is always a 10 pixel border
			float lineThreshold = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale / 100.0f;
			// A 2 pixel line at ShowScale 100 gives a 12 pixel wide hit band centred on the
			// outline.
			lineThreshold += 10.0f;
			using (Pen clickPen = new Pen(Color.White, lineThreshold)) 
			{
				using (GraphicsPath path = new GraphicsPath()) 
				{
					path.AddRectangle(rect);
					return path.IsOutlineVisible(x, y, clickPen);
				}
			}
		}

        private void SetDrawingProperties(Graphics graphics)
        {
            graphics.SmoothingMode = SmoothingMode.HighQuality;
            graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
            graphics.CompositingQuality = CompositingQuality.HighQuality;
            graphics.PixelOffsetMode = PixelOffsetMode.None;
        }

        /// <summary>
        /// Draw a nice "alpha shadow" in "layers".
        /// </summary>
        /// <param name="graphics">Graphics</param>
        /// <param name="lineThickness">float</param>
        /// <param name="lineVisible">bool</param>
        private void DrawShadow(Graphics graphics, float lineThickness, bool lineVisible)
        {
            int alpha = 100;
            int alphaStep = alpha;
            int steps = 5;
            // Each pass moves the rectangle one pixel further right and down and lowers alpha by
            // 100 / 5 = 20. With a visible line the passes are i = 1..5 with alpha 100, 80, 60,
            // 40, 20; without one they are i = 0..5, running from 100 down to 0.
            for (int i = lineVisible ? 1 : 0; i <= steps; i++)
            {
                using (Pen alphaShadowPen = new Pen(Color.FromArgb(alphaStep, 100, 100, 100)))
                {
                    // Shadow layers match the outline width, or are 1 pixel wide when there is no
                    // outline.
                    alphaShadowPen.Width = lineVisible ? lineThickness : 1;
                    Rectangle rect = GuiRectangle.GetGuiRectangle(Left + i, Top + i, Width, Height);

                    graphics.DrawRectangle(alphaShadowPen, rect);
                    alphaStep -= alpha / steps;
                }
            }
		}
	}
}
