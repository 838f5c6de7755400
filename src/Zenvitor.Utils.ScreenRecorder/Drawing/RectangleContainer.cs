/*
 * Draws a rectangle with an optional fill, outline and stepped shadow, reading its style from
 * fields registered by the parent constructor. Draw saves the graphics state, applies quality
 * settings, then paints the shadow, fill and outline in that order, and restores the state.
 * ClickableAt hit-tests against the interior or a widened outline. In both methods the line
 * thickness scales by ShowScale as a percentage.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

using Zenvitor.Utils.ScreenRecorder.Imaging;

namespace  Zenvitor.Utils.ScreenRecorder.Drawing {
	[Serializable()]
	public class RectangleContainer : DrawableContainer {
		public RectangleContainer(Surface parent) : base(parent) {
			// Defaults: a 2px solid red line, no fill, a transparent fill colour and no shadow.
			AddField(GetType(), FieldType.LINE_THICKNESS, 2, true);
			AddField(GetType(), FieldType.LINE_STYLE, DashStyle.Solid, true);
			AddField(GetType(), FieldType.LINE_COLOR, Color.Red, true);
			AddField(GetType(), FieldType.FILL, false, true);
			AddField(GetType(), FieldType.FILL_COLOR, Color.Transparent, true);
			AddField(GetType(), FieldType.SHADOW, false, false);
		}
		
		/// <summary>
		/// Registers no fields.
		/// </summary>
		public RectangleContainer(){
		}
		
		public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm) {		
			GraphicsState state = graphics.Save();
			SetDrawingProperties(graphics);

			// ShowScale is a percentage; thickness 2 at 150 gives 3.
			float lineThickness = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale / 100f;
			Color lineColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
			Color fillColor = GetFieldValueAsColor(FieldType.FILL_COLOR);
			bool shadow = GetFieldValueAsBool(FieldType.SHADOW);
			// The outline counts as visible only with a positive thickness and a colour that
			// Colors.IsVisible accepts.
			bool lineVisible = lineThickness > 0 && Colors.IsVisible(lineColor);
			
			if(shadow) {
				// No shadow is drawn when neither the outline nor the fill would show.
				if (lineVisible || Colors.IsVisible(fillColor)) {
					DrawShadow(graphics, lineThickness, lineVisible);							
				}
			}
			Rectangle rect = GuiRectangle.GetGuiRectangle(Left, Top, Width, Height);
			// Needs both the FILL flag and a visible colour, so the transparent default paints
			// nothing even with FILL on.
			if (GetFieldValueAsBool(FieldType.FILL) && Colors.IsVisible(fillColor)) {
				using (Brush fillBrush = new SolidBrush(fillColor)) {
					graphics.FillRectangle(fillBrush, rect);
				}
			}
			
			// The outline is drawn without antialiasing, after the fill.
			graphics.SmoothingMode = SmoothingMode.HighSpeed;
			if (lineVisible) {
				using (Pen pen = new Pen(lineColor, lineThickness)) {
					pen.DashStyle = GetFieldValueAsDashStyle(FieldType.LINE_STYLE);
					graphics.DrawRectangle(pen, rect);
				}
			}
			
			// Restoring leaves the caller's Graphics settings untouched.
			graphics.Restore(state);
		}
		
		public override bool ClickableAt(int x, int y) {
			bool style = GetFieldValueAsBool(FieldType.FILL);
			Rectangle r = GuiRectangle.GetGuiRectangle(Left, Top, Width, Height);
			// Clicks inside count when the rectangle is filled, or when it is no bigger than a
			// gripper in width or height.
			if(style || Width <=  Gripper.SIDE_LENGTH || Height <= Gripper.SIDE_LENGTH) {				
				if (r.Contains(x, y)) {
					return true;					
				}			
			}		
			
			float lineThickness = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale / 100f;
			// A 10px margin makes thin lines easy to hit; thickness 2 at 100% gives a 12px band
			// along the outline.
			lineThickness += 10;
			using (Pen pen = new Pen(Color.White, lineThickness)) {
				using (GraphicsPath path = new GraphicsPath()){ 
					path.AddRectangle(r);
					return path.IsOutlineVisible(x, y, pen);
				}
			}			
		}
		
		private void SetDrawingProperties(Graphics graphics) {
			graphics.SmoothingMode = SmoothingMode.HighQuality;
			graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
			graphics.CompositingQuality = CompositingQuality.HighQuality;
			graphics.PixelOffsetMode = PixelOffsetMode.None;
		}
		
		private void DrawShadow (Graphics graphics, float lineThickness, bool lineVisible) {
			int basealpha = 100;
			int alpha = basealpha;
			int steps = 5;
			
			// Each step offsets the rectangle one more pixel down-right, and alpha drops by 20 per
			// step. With an outline this gives five rectangles at offsets 1 to 5, alpha 100 to 20,
			// in line-thickness pens. Without one it gives six 1px rectangles at offsets 0 to 5,
			// alpha 100 to 0.
			for(int i = lineVisible ? 1 : 0; i <= steps; i++) {
				using (Pen shadowPen = new Pen(Color.FromArgb(alpha,100,100,100))){
					shadowPen.Width = lineVisible ? lineThickness : 1f;
					Rectangle shadowRect = GuiRectangle.GetGuiRectangle(Left + i, Top + i, Width, Height);
					graphics.DrawRectangle(shadowPen, shadowRect);
				}
				alpha -= basealpha/steps;
			}
		}
	}
}
