/*
 * Draws a speech bubble: an elliptical arc with a gap, whose two ends are joined by straight lines
 * to a tail tip at the container's far corner (Left + Width, Top + Height). CreateBubble rebuilds
 * that path whenever it is needed, and CalculateAngle sizes and places the gap from the
 * rectangle's aspect ratio and from the signs of Width and Height. Draw, DrawShadow and
 * ClickableAt all rebuild the path rather than keep it. Draw paints an optional stepped shadow
 * first, then the fill, then the outline, and restores the Graphics state it changed on every way
 * out.
 */
using System;
using System.Linq;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Xml.Serialization;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// Description of BubbleContainer.
    /// </summary>
    [Serializable]
    internal class BubbleContainer : DrawableContainer
    {
        public BubbleContainer()
        {
        }

        /// <summary>
        /// Registers the style fields that Draw and ClickableAt read. The defaults are a 2-pixel
        /// solid red outline, a transparent fill that is off, and no shadow.
        /// </summary>
        public BubbleContainer(Surface parent)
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
        /// Draw the bubble
        /// </summary>
        public override void Draw(Graphics graphics, Bitmap bmp, RenderMode renderMode)
        {
            GraphicsState state = graphics.Save();
            SetDrawingProperties(graphics);
            // The field value is scaled by ShowScale as a percentage, so a thickness of 2 at
            // ShowScale 150 gives a 3-pixel pen.
            float lineThickness = GetFieldValueAsFloat(FieldType.LINE_THICKNESS) * ShowScale / 100f;
            Color lineColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
            Color fillColor = GetFieldValueAsColor(FieldType.FILL_COLOR);
            bool shadow = GetFieldValueAsBool(FieldType.SHADOW);
            bool lineVisible = lineThickness > 0f && Colors.IsVisible(lineColor);
            // The shadow is skipped when neither the outline nor the fill would show.
            if (shadow && (lineVisible || Colors.IsVisible(fillColor)))
            {
                DrawShadow(graphics, lineThickness, lineVisible);
            }

            // Width and Height keep their signs here because CreateBubble uses them to turn the
            // gap toward the tail tip.
            Rectangle rect = new Rectangle(Left, Top, Width, Height);

            using (GraphicsPath bubblePath = CreateBubble(rect))
            {
                // A null path means the rectangle is under 2 pixels in one direction. The saved
                // state has to be restored here because the finally below is not yet in effect.
                if (bubblePath == null)
                {
                    graphics.Restore(state);
                    return;
                }

                try
                {
                    using (Region region = new Region(bubblePath))
                    {
                        bool fillBubble = GetFieldValueAsBool(FieldType.FILL);

                        // Bubbles no larger than a gripper in either direction are filled even
                        // when FILL is off. The fill color is used as is, so the transparent
                        // default paints nothing visible.
                        if (fillBubble || Width <= Gripper.SIDE_LENGTH || Height <= Gripper.SIDE_LENGTH)
                        {
                            using (Brush brush = new SolidBrush(fillColor))
                            {
                                graphics.FillRegion(brush, region);
                            }
                        }
                    }

                    // The outline is clipped to DrawingBounds; the Restore in finally undoes the
                    // clip.
                    graphics.SetClip(DrawingBounds);
                    graphics.SmoothingMode = SmoothingMode.AntiAlias;
                    if (lineVisible)
                    {
                        using (Pen pen = new Pen(lineColor, lineThickness))
                        {
                            pen.DashStyle = GetFieldValueAsDashStyle(FieldType.LINE_STYLE);
                            graphics.DrawPath(pen, bubblePath);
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
            GraphicsPath path = CreateBubble(new Rectangle(Left, Top, Width, Height));

            if (path == null)
            {
                return false;
            }

            bool fillBubble = GetFieldValueAsBool(FieldType.FILL);

            // Only a filled bubble accepts clicks inside its area; otherwise only points near the
            // outline hit.
            if (fillBubble)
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

            // For example, a thickness of 2 at ShowScale 100 gives a 12-pixel test pen, so points
            // within about 6 pixels on either side of the outline count as a hit.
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
            // With a visible outline, the copies are offset by 1 to 5 pixels at alphas 100, 80,
            // 60, 40 and 20. Without one, the loop starts at offset 0 with alpha 100, and the
            // sixth copy reaches alpha 0.
            for (int i = lineVisible ? 1 : 0; i <= steps; i++)
            {
                using (Pen shadowPen = new Pen(Color.FromArgb(alpha, 100, 100, 100)))
                {
                    // Without a visible outline, the shadow is a 1-pixel line in the shape of the
                    // bubble.
                    shadowPen.Width = lineVisible ? lineThickness : 1;
                    Rectangle rect = new Rectangle(Left + i, Top + i, Width, Height);
                    using (var path = CreateBubble(rect))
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

        private GraphicsPath CreateBubble(Rectangle rect)
        {
            // Sizes are checked by magnitude, so a bubble dragged up or left still gets a path.
            // Anything under 2 pixels across yields null, and every caller checks for that.
            if (Math.Abs(rect.Width) < 2 || Math.Abs(rect.Height) < 2)
            {
                return null;
            }

            rect = GuiRectangle.GetGuiRectangle(rect.Left, rect.Top, rect.Width, rect.Height);

            float sa = 0, swa = 0;

            CalculateAngle(rect, ref sa, ref swa);

            RectangleF bubbleRect = new RectangleF(rect.Location, rect.Size);
            GraphicsPath bubblePath = new GraphicsPath();
            bubblePath.AddArc(bubbleRect, sa, swa);

            // The tail edges are added only when the arc produced points. They run from the arc's
            // last point to the tip and back to its first point, which closes the outline.
            if (bubblePath.PointCount > 0)
            {
                // The tip is the container's own far corner, not a corner of rect, so the shifted
                // shadow copies all share the same tip.
                PointF endPoint = new PointF(Left + Width, Top + Height);
                bubblePath.AddLine(bubblePath.PathPoints[bubblePath.PointCount - 1], endPoint);
                bubblePath.AddLine(endPoint, bubblePath.PathPoints[0]);
            }

            return bubblePath;
        }

        /// <summary>
        /// Worked example for a 200 x 100 rectangle dragged down and right: percent1 = 30 * 100 /
        /// 200 = 15 and percent2 = 30 * 200 / 100 = 60. The sweep is then 15 + 270 + 60 = 345 and
        /// the start is 90 - 60 = 30 degrees. The arc runs clockwise from 30 to 375 degrees, which
        /// leaves a 15-degree gap just below the rightmost point, toward the tail.
        /// </summary>
        private void CalculateAngle(Rectangle borderRect, ref float startAngle, ref float sweepAngle)
        {
            float percent1 = 30;
            float percent2 = 30;
            percent1 = percent1 * borderRect.Height / borderRect.Width;
            percent2 = percent2 * borderRect.Width / borderRect.Height;

            // percent1 grows with the height and percent2 with the width. Each is clamped to at
            // least 5 degrees, and the upper bound of 85 or 75 depends on which side is longer.
            if (borderRect.Width > borderRect.Height)
            {
                percent1 = Math.Max(5, Math.Min(percent1, 85));
                percent2 = Math.Max(5, Math.Min(percent2, 75));
            }
            else
            {
                percent1 = Math.Max(5, Math.Min(percent1, 75));
                percent2 = Math.Max(5, Math.Min(percent2, 85));
            }

            sweepAngle = percent1 + (360 - 90) + percent2;
            // The sweep is the same in all four cases; only the start angle changes. The signs of
            // Width and Height pick it so the gap faces the quadrant holding the tail tip, for
            // example upper right when Width is positive and Height negative.
            if (Width > 0 && Height > 0)
            {
                startAngle = 90 - percent2;
            }
            else if (Width > 0 && Height < 0)
            {
                startAngle = -1 * percent1;
            }
            else if (Width < 0 && Height > 0)
            {
                startAngle = -180 - percent1;
            }
            else
            {
                startAngle = -90 - percent2;
            }
        }
    }
}
