/*
 * Draws a rounded-corner rectangle annotation with the same six fields, layered shadow and
 * hit-test rules as the plain rectangle, but every outline comes from CreateRoundRectangle. That
 * helper returns null for a zero width or height and a square-cornered path when a side is at most
 * 2. Otherwise it returns a rounded path with a corner radius of at most 20. Draw and ClickableAt
 * stop early when no path is produced, and Draw restores the saved graphics state on each of its
 * return paths.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    [Serializable]
    internal class RoundedRectangleContainer : DrawableContainer
    {
        public RoundedRectangleContainer() : base()
        {
        }

        public RoundedRectangleContainer(Surface parent) : base(parent)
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
            GraphicsState state = graphics.Save();
            SetDrawingProperties(graphics);

            float lineThickness = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale / 100.0f;
            Color lineColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
            Color fillColor = GetFieldValueAsColor(FieldType.FILL_COLOR);
            bool shadow = GetFieldValueAsBool(FieldType.SHADOW);
            bool lineVisible = (lineThickness > 0) && lineColor.IsVisible();
            bool fill = GetFieldValueAsBool(FieldType.FILL);

            if (shadow)
            {
                if (lineVisible || fillColor.IsVisible())
                {
                    DrawShadow(graphics, lineThickness, lineVisible);
                }
            }

            Rectangle rect = GuiRectangle.GetGuiRectangle(Left, Top, Width, Height);
            // A null path means a zero width or height. There is nothing to fill or stroke, but
            // the state saved above must still be restored before returning.
            GraphicsPath path = CreateRoundRectangle(rect);
            if (path == null)
            {
                graphics.Restore(state);
                return;
            }

            try
            {
                // The fill goes through a Region built from the path, so the rounded corners are
                // kept in the filled area.
                using (Region region = new Region(path))
                {
                    if (fill && fillColor.IsVisible())
                    {
                        using (Brush brush = new SolidBrush(fillColor))
                        {
                            graphics.FillRegion(brush, region);
                        }
                    }
                }

                // Lines under 2 pixels are drawn with a half-pixel offset. For example, thickness
                // 1 at ShowScale 150 gives 1.5 and takes this branch.
                bool halfPixel = lineThickness < 2;
                if (halfPixel)
                {
                    graphics.PixelOffsetMode = PixelOffsetMode.Half;
                }

                graphics.SmoothingMode = SmoothingMode.AntiAlias;

                if (lineVisible)
                {
                    using (Pen pen = new Pen(lineColor, lineThickness))
                    {
                        pen.DashStyle = GetFieldValueAsDashStyle(FieldType.LINE_STYLE);
                        graphics.DrawPath(pen, path);

                        if (halfPixel) {
                            // Otherwise thickness < 2 will be incorrectly rendered when next pixel is also drawn, so draw again to make it more uniform.
                            graphics.DrawPath(pen, path);
                        }
                    }
                }
            }
            finally
            {
                // finaly makes the code more reliable, 
                // it prevents the filling, which can be very big, from remaining visible outside the canvas.
                graphics.Restore(state);
                // The path was created by this method, so it is disposed here, after the state is
                // restored.
                path.Dispose();
            }
        }

        public override bool ClickableAt(int x, int y)
        {
            // This path is built just for the hit test and is disposed after the outline check.
            GraphicsPath gp = CreateRoundRectangle(GuiRectangle.GetGuiRectangle(Left, Top, Width, Height));

            if (gp == null)
            {
                return false;
            }
			
            bool fill = GetFieldValueAsBool(FieldType.FILL);
            // As with the plain rectangle, a filled or gripper-sized shape is hit anywhere inside
            // its rounded area, tested through a Region.
            if (fill || (Width <= Gripper.SIDE_LENGTH) || (Height <= Gripper.SIDE_LENGTH)) 
            {
                using (Region region = new Region(path: gp))
                {
                    if (region.IsVisible(x, y))
                        return true;
                }
			}
			
			// For rectangles there is always a 10 pixel border
			float lineThreshold = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale / 100.0f;
			// The hit band is the scaled thickness plus 10 pixels, centred on the rounded outline.
			lineThreshold += 10.0f;
			using (Pen clickPen = new Pen(Color.White, lineThreshold)) 
			{
                bool isClicked = gp.IsOutlineVisible(x, y, clickPen);
                gp.Dispose();
				return isClicked;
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
            // Same layering as the plain rectangle: the offset grows by 1 and alpha drops by 20 on
            // each pass. Each layer gets its own rounded path, which is skipped when null and
            // disposed right after drawing.
            for (int i = lineVisible ? 1 : 0; i <= steps; i++)
            {
                using (Pen alphaShadowPen = new Pen(Color.FromArgb(alphaStep, 100, 100, 100)))
                {
                    alphaShadowPen.Width = lineVisible ? lineThickness : 1;
                    Rectangle rect = GuiRectangle.GetGuiRectangle(Left + i, Top + i, Width, Height);
                    GraphicsPath gp = CreateRoundRectangle(rect);
                    if (gp != null)
                    {
                        graphics.DrawPath(alphaShadowPen, gp);
                        gp.Dispose();
                    }
                    alphaStep -= alpha / steps;
                }
            }
        }
        private GraphicsPath CreateRoundRectangle(Rectangle rect)
        {
            // Callers treat null as nothing to draw and nothing to hit.
            if (rect.Width == 0 || rect.Height == 0)
            {
                return null;
            }
            // Sides of 1 or 2 pixels leave no room for a curve, so a square-cornered path is used.
            if (rect.Width <= 2 || rect.Height <= 2)
            {
                var path = new GraphicsPath();
                path.AddRectangle(rect);
                return path;
            }

            int radius;
            // Examples: 100 x 60 gives radius 20; 30 x 100 gives 30 / 2 = 15; 41 x 40 gives 40 / 2
            // = 20.
            if (rect.Width > 40 && rect.Height > 40) {
                radius = 20;
            }
            else
            {
                radius = Math.Min(rect.Width, rect.Height) / 2;
            }

            return RoundedRectangle.Create(rect.Left, rect.Top, rect.Width, rect.Height, radius);
        }
    }
}
