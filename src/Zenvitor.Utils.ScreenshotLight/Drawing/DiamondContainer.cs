/*
 * Draws a diamond whose four corners sit at the midpoints of the sides of the container's bounding
 * rectangle, with an optional stepped shadow, fill and dashed outline. Draw, DrawShadow and
 * ClickableAt each pass the bounds through GuiRectangle.GetGuiRectangle and rebuild the path with
 * CreateDiamond, which returns null for rectangles too small to draw. Draw saves the Graphics
 * state first and restores it on every way out, so the quality and smoothing settings it changes
 * do not outlast the call.
 */
using System;
using System.Linq;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Xml.Serialization;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// Description of DiamondContainer.
    /// </summary>
    [Serializable]
    internal class DiamondContainer : DrawableContainer
    {
        public DiamondContainer()
        {
        }

        /// <summary>
        /// Registers the style fields that Draw and ClickableAt read. The defaults are a 2-pixel
        /// solid red outline, a transparent fill that is off, and no shadow.
        /// </summary>
        public DiamondContainer(Surface parent)
            : base(parent)
        {
            AddField(GetType(), FieldType.LINE_THICKNESS, 2, true);
            AddField(GetType(), FieldType.LINE_STYLE, DashStyle.Solid, true);
            AddField(GetType(), FieldType.LINE_COLOR, Color.Red, true);
            AddField(GetType(), FieldType.FILL, false, true);
            AddField(GetType(), FieldType.FILL_COLOR, Color.Transparent, true);
            AddField(GetType(), FieldType.SHADOW, false, false);
        }

        /// <summary>
        /// Draw the diamond
        /// </summary>
        public override void Draw(Graphics graphics, Bitmap bmp, RenderMode renderMode)
        {
            GraphicsState state = graphics.Save();
            SetDrawingProperties(graphics);
            // For example, LINE_THICKNESS 4 at ShowScale 50 gives a 2-pixel pen. A result of 0
            // hides the outline, which also makes the shadow a 1-pixel line.
            float lineThickness = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale / 100f;
            Color lineColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
            Color fillColor = GetFieldValueAsColor(FieldType.FILL_COLOR);
            bool shadow = GetFieldValueAsBool(FieldType.SHADOW);
            bool lineVisible = lineThickness > 0f && Colors.IsVisible(lineColor);
            if (shadow && (lineVisible || Colors.IsVisible(fillColor)))
            {
                DrawShadow(graphics, lineThickness, lineVisible);
            }

            // Unlike the bubble, the diamond has no tail, so no drag direction is needed and only
            // the rectangle from GetGuiRectangle is used.
            Rectangle rect = GuiRectangle.GetGuiRectangle(Left, Top, Width, Height);

            using (GraphicsPath diamondPath = CreateDiamond(rect))
            {
                // Restore is repeated here because the try/finally below has not been entered yet.
                if (diamondPath == null)
                {
                    graphics.Restore(state);
                    return;
                }

                try
                {
                    using (Region region = new Region(diamondPath))
                    {
                        bool fillBubble = GetFieldValueAsBool(FieldType.FILL);

                        // The fill is painted only when FILL is on and its color is visible. Small
                        // diamonds get no special fill here; that rule lives in ClickableAt.
                        if (fillBubble && Colors.IsVisible(fillColor))
                        {
                            using (Brush brush = new SolidBrush(fillColor))
                            {
                                graphics.FillRegion(brush, region);
                            }
                        }
                    }

                    graphics.SmoothingMode = SmoothingMode.AntiAlias;
                    if (lineVisible)
                    {
                        using (Pen pen = new Pen(lineColor, lineThickness))
                        {
                            pen.DashStyle = GetFieldValueAsDashStyle(FieldType.LINE_STYLE);
                            graphics.DrawPath(pen, diamondPath);
                        }
                    }
                }
                finally
                {
                    graphics.Restore(state);
                }
            }
        }

        /// <summary>
        /// This checks if the supplied point "hits" the drawable.
        /// This is different from the Contains, simply checking if the point is inside the region.
        /// </summary>
        /// <returns>true if the drawable is "hit"</returns>
        public override bool ClickableAt(int x, int y)
        {
            GraphicsPath path = CreateDiamond(GuiRectangle.GetGuiRectangle(Left, Top, Width, Height));
            if (path == null)
            {
                return false;
            }

            bool fillDiamond = GetFieldValueAsBool(FieldType.FILL);
            // Diamonds no larger than a gripper in either direction are hit-tested by their whole
            // area even when they are not filled.
            if (fillDiamond || Width <= Gripper.SIDE_LENGTH || Height <= Gripper.SIDE_LENGTH)
            {
                using (Region region = new Region(path))
                {
                    if (region.IsVisible(x, y))
                    {
                        return true;
                    }
                }
            }

            float lineThickness = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale / 100f;

            // For example, a thickness of 3 at ShowScale 200 gives 6, widened to a 16-pixel test
            // pen that reaches about 8 pixels on either side of the outline.
            lineThickness += 10; // take a large margin of the drawing path, so even shadow "hits", but no more than 5 pixels

            using (Pen pen = new Pen(Color.White, lineThickness))
            {
                bool returnValue = path.IsOutlineVisible(x, y, pen);
                path.Dispose();
                return returnValue;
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
            // Shadow
            int basealpha = 100;
            int alpha = basealpha;
            int steps = 5;
            // Offsets start at 1 pixel when the outline is visible and at 0 otherwise. The alpha
            // falls by 100 / 5 = 20 on each step, ending at 20 or at 0.
            for (int i = lineVisible ? 1 : 0; i <= steps; i++)
            {
                using (Pen shadowPen = new Pen(Color.FromArgb(alpha, 100, 100, 100)))
                {
                    shadowPen.Width = lineVisible ? lineThickness : 1;
                    // Each copy is the diamond shifted i pixels right and down, at the same size.
                    Rectangle rect = GuiRectangle.GetGuiRectangle(Left + i, Top + i, Width, Height);
                    using (var path = CreateDiamond(rect))
                    {
                        if (path != null)
                        {
                            graphics.DrawPath(shadowPen, path);
                        }
                    }
                }
                alpha -= basealpha / steps;
            }
        }

        private GraphicsPath CreateDiamond(Rectangle rect)
        {
            // A rectangle that is 1 pixel or less in either direction gives null. Callers then
            // skip drawing or report no hit.
            if (rect.Width <= 1 || rect.Height <= 1)
            {
                return null;
            }

            // The corners are the side midpoints, computed with integer division. For the
            // rectangle (10, 20, 101, 50) they are (60, 20), (111, 45), (60, 70) and (10, 45).
            Point[] points =
            {
                new Point(rect.Left + rect.Width / 2, rect.Top),
                new Point(rect.Right, rect.Top + rect.Height / 2),
                new Point(rect.Left + rect.Width / 2, rect.Bottom),
                new Point(rect.Left, rect.Top + rect.Height / 2)
            };
            GraphicsPath graphicsPath = new GraphicsPath();
            graphicsPath.AddLines(points);
            // AddLines leaves the figure open, so the fourth edge back to the top corner is added
            // explicitly. Given the size guard above, the first and last corners always differ, so
            // this edge is always added.
            if (!points[points.Length - 1].Equals(points[0]))
            {
                graphicsPath.AddLine(points[points.Length - 1], points[0]);
            }

            return graphicsPath;
        }
    }
}
