/*
 * Draws an ellipse annotation within Left, Top, Width and Height, using line, fill and shadow
 * settings registered as fields in the constructor. Draw saves the graphics state, sets smoothing,
 * then paints an optional stepped grey shadow, the fill and the outline before restoring the
 * state. Hit testing accepts the interior when filled or small, and otherwise a widened band
 * around the outline.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using Zenvitor.Utils.Imaging;
using Point = System.Drawing.Point;
using Rectangle = System.Drawing.Rectangle;

namespace  Zenvitor.Utils.ScreenshotLight.Drawing {
	[Serializable()]
	internal class EllipseContainer : DrawableContainer {
		public EllipseContainer() {
		}

		public EllipseContainer(Surface parent)
			: base(parent)
		{
			AddField(GetType(), FieldType.LINE_THICKNESS, 2, true);
			AddField(GetType(), FieldType.LINE_STYLE, DashStyle.Solid, true);
			AddField(GetType(), FieldType.LINE_COLOR, Color.Red, true);
			AddField(GetType(), FieldType.FILL, false, true);
			AddField(GetType(), FieldType.FILL_COLOR, Color.Transparent, true);
			AddField(GetType(), FieldType.SHADOW, false, false);
		}

		public override void Draw(Graphics graphics, Bitmap bmp, RenderMode renderMode)
		{
			// Restoring this state at the end undoes the quality settings that
			// SetDrawingProperties applies.
			var state = graphics.Save();

			SetDrawingProperties(graphics);
			
			// The thickness is scaled by ShowScale as a percentage and truncated: 2 at 150 gives
			// 3, but 2 at 40 gives 0, which hides the outline.
			float borderThickness = (int)(GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale / 100);
			var lineColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
			var fillColor = GetFieldValueAsColor(FieldType.FILL_COLOR);
			bool shadow = GetFieldValueAsBool(FieldType.SHADOW);
			bool lineVisible = borderThickness > 0 && Colors.IsVisible(lineColor);
				
			if (shadow)
			{
				// The shadow is drawn only when a visible outline or fill colour would cast it.
				if (lineVisible || Colors.IsVisible(fillColor))
				{
					DrawShadow(graphics, borderThickness, lineVisible);
				}
			}

			Rectangle rect = GuiRectangle.GetGuiRectangle(Left, Top, Width, Height);
			
			// The fill is painted before the outline so the border stays on top.
			bool fill = GetFieldValueAsBool(FieldType.FILL);
			if (fill && Colors.IsVisible(fillColor))
			{
				using (Brush brush = new System.Drawing.SolidBrush(fillColor))
				{
					graphics.FillEllipse(brush, rect);
				}
			}
			
			if (lineVisible)
			{
				using (var pen = new Pen(lineColor, borderThickness))
				{
					pen.DashStyle = GetFieldValueAsDashStyle(FieldType.LINE_STYLE);
					graphics.DrawEllipse(pen, rect);
				}
			}

			graphics.Restore(state);
		}

		public override bool Contains(int x, int y)
		{
			double px = x - (Left + Width / 2);
			double py = y - (Top + Height / 2);
			// Points exactly on the boundary are excluded by the strict comparison. A zero width
			// or height yields infinity or NaN, so no point is contained.
			return ((Math.Pow(px, 2) / (Math.Pow((Width / 2), 2)))
			        + (Math.Pow(py, 2) / Math.Pow((Height / 2), 2))) < 1;
		}

		public override bool ClickableAt(int x, int y)
		{
			bool fill = GetFieldValueAsBool(FieldType.FILL);
			// An unfilled ellipse with a side no longer than Gripper.SIDE_LENGTH still accepts
			// clicks inside it.
			if (fill || (Width <= Gripper.SIDE_LENGTH || Height <= Gripper.SIDE_LENGTH))
			{
				// Inside of ellipse is clickable
				if (Contains(x, y))
				{
					return true;
				}
			}

			// If we don't "fill", only the borders are clickable
			float lineThickness = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale / 100;
			// The extra 10 widens the hit band around the outline: thickness 2 at scale 100 gives
			// a 12-wide pen, about 6 on each side.
			lineThickness += 10;
			using (Pen pen = new Pen(Color.White, lineThickness))
			{
				using (GraphicsPath gp = new GraphicsPath())
				{
					gp.AddEllipse(GuiRectangle.GetGuiRectangle(Left, Top, Width, Height));
					return gp.IsOutlineVisible(x, y, pen);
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

		private void DrawShadow(Graphics graphics, float lineThickness, bool lineVisible)
		{
			int alpha = 100;
			int alphaStep = alpha;
			int steps = 5;
			// The alpha starts at 100 and drops by 20 for each offset. With an outline, offsets 1
			// to 5 get alphas 100 to 20. Without one, offsets 0 to 5 use 1-wide pens, and the last
			// has alpha 0.
			for (int i = lineVisible ? 1 : 0; i <= steps; i++)
			{
				using (var shadowPen = new Pen(Color.FromArgb(alphaStep, 100, 100, 100)))
				{
					shadowPen.Width = lineVisible ? lineThickness : 1;
					Rectangle drawRect = GuiRectangle.GetGuiRectangle(Left + i, Top + i, Width, Height);
					graphics.DrawEllipse(shadowPen, drawRect);
					alphaStep -= (alpha / steps);
				}
			}
		}
	}
}
