/*
 * Draws a user's freehand stroke as a path. Its width, color and dash style come from fields, and
 * optional arrow or dot heads can be added at either end. Draw scales the thickness by ShowScale,
 * builds a pen, applies the head caps through SetPenCap and draws the path. All drawing happens
 * inside a saved Graphics state, so the quality settings it changes don't leak out. ClickableAt
 * first asks the base class, then hit-tests the stroke's outline with a widened pen. It excludes
 * small boxes around the two end points.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using Zenvitor.Utils.Imaging;
using System.Runtime.Serialization;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	/// <summary>
	/// This container takes care of the freehand drawings
	/// </summary>
	[Serializable]
	internal class FreehandContainer : PathContainer
	{
		/// <summary>
		/// Shared by every instance; Draw assigns these caps to its pens and never disposes them.
		/// </summary>
		private static readonly AdjustableArrowCap ARROW_CAP = new AdjustableArrowCap(3.5f, 3.5f);
		private static readonly CustomLineCap DOT_CAP;

		static FreehandContainer()
		{
			using (var dotPath = new GraphicsPath())
			{
				// Custom cap coordinates are in units of pen width, so this 4-unit dot grows with
				// the line thickness.
				dotPath.AddEllipse(-2, -3, 4, 4);
				DOT_CAP = new CustomLineCap(dotPath, null);
			}
		}

		/// <summary>
		/// Don't display rotation marker
		/// </summary>
		public FreehandContainer()
		{
			CanRotate = false;
		}
		
		public FreehandContainer(Surface parent) : base (parent)
		{
			CanRotate = false;
			AddField(GetType(), FieldType.LINE_THICKNESS, 3, true);
			AddField(GetType(), FieldType.LINE_COLOR, Color.Red, true);
			AddField(GetType(), FieldType.LINE_STYLE, DashStyle.Solid, true);
			AddField(GetType(), FieldType.HEADEND_STYLE, HeadEndStyle.None, false);
		}
		
		/// <summary>
		/// Deserialization does not run constructors, so the rotation flag is set again here.
		/// </summary>
		[OnDeserialized]
		protected void OnDeserialized (StreamingContext context)
		{
			CanRotate = false;
		}
		
		public override void Draw(Graphics graphics, Bitmap bmp, RenderMode renderMode)
		{
			GraphicsState state = graphics.Save();
			SetDrawGraphicsMode(graphics);
			// ShowScale acts as a percentage: thickness 3 at ShowScale 200 gives a 6-pixel pen, at
			// 100 a 3-pixel pen.
			float lineThickness = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale/100;
			Color lineColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
			
			HeadEndStyle headEndStyle = (HeadEndStyle)GetFieldValue(FieldType.HEADEND_STYLE);
			using (Pen p = new Pen(lineColor))
			{
			    p.Width = lineThickness;
				// A zero thickness draws nothing, selection border included.
				if (p.Width > 0.0f)
				{
					SetPenCap(headEndStyle, p);
					p.DashStyle = GetFieldValueAsDashStyle(FieldType.LINE_STYLE);
					graphics.DrawPath(p, freehandPath);
					if ((isRecalculated && Selected) && renderMode == RenderMode.EDIT)
						DrawSelectionBorder(graphics);
				}
			}
			// Undoes the quality modes set by SetDrawGraphicsMode, so later drawing on this
			// Graphics is unaffected.
			graphics.Restore(state);
		}

		public override bool ClickableAt(int x, int y)
        {
	        bool returnvalue = base.ClickableAt(x, y);
			if (returnvalue)
			{
				float lineThickness = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale/100;
				using (Pen pen = new Pen(Color.White))
				{
					// Adds ten pixels of tolerance: a 3-pixel line at scale 100 is hit anywhere
					// within a 13-pixel-wide band around the path.
					pen.Width = lineThickness + 10;
	
					returnvalue = freehandPath.IsOutlineVisible(x, y, pen);
				}
				if (returnvalue)
				{
					// check if handle-points are clicked, than we don't want to return true
                    if (freehandPath.PointCount > 0)
                    {
						PointF startPoint = freehandPath.PathPoints[0];
						PointF endPoint = freehandPath.PathPoints[freehandPath.PointCount-1];

						// Make Rectangles to compare to, make them slightly bigger than they really are
						RectangleF startRect = new RectangleF(startPoint.X - 2, startPoint.Y - 2, 5, 5);
						RectangleF endRect = new RectangleF(endPoint.X - 2, endPoint.Y - 2, 5, 5);
						
						// Each box spans from 2 before to 3 after an end point on both axes; a
						// click inside either box returns false.
						returnvalue = !startRect.Contains(x, y) && !endRect.Contains(x, y);
					}
				}
			}
							
			return returnvalue;
        }
		
		protected void SetDrawGraphicsMode(Graphics graphics)
		{
			graphics.SmoothingMode = SmoothingMode.HighQuality;
			graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
			graphics.CompositingQuality = CompositingQuality.HighQuality;
			graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;
		}

		/// <summary>
		/// None matches no branch and leaves the pen's default caps; the TwoHead values match two
		/// branches and set both ends.
		/// </summary>
		private void SetPenCap(HeadEndStyle heads, Pen pen)
		{
			if (heads == HeadEndStyle.StartHeadArrow || heads == HeadEndStyle.TwoHeadArrows)
				pen.CustomStartCap = ARROW_CAP;

			if (heads == HeadEndStyle.EndHeadArrow || heads == HeadEndStyle.TwoHeadArrows)
				pen.CustomEndCap = ARROW_CAP;

			if (heads == HeadEndStyle.StartHeadDots || heads == HeadEndStyle.TwoHeadDots)
				pen.CustomStartCap = DOT_CAP;

			if (heads == HeadEndStyle.EndHeadDots || heads == HeadEndStyle.TwoHeadDots)
				pen.CustomEndCap = DOT_CAP;
		}
	}
}
