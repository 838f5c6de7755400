/*
 * Draws an arrow from the container's top-left point (Left, Top) to the point (Right, Bottom), and
 * fills the shape in the line colour. The outline is kept as a cached GraphicsPath built by
 * makeArrowPath from the bounds and line thickness. The path is rebuilt after bounds, location,
 * thickness or cloned data change, and after deserialization. Draw and ClickableAt both use that
 * path, so the painted shape and the clickable area match. Initialize hooks the thickness handler
 * and disables most grippers.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.Serialization;


namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// This container is used for the arrow drawable
    /// </summary>
    [Serializable()]
    internal class ArrowContainer : DrawableContainer
    {
        /// <summary>
        /// GraphicsPath is kept out of serialization; ContainerDeserialized rebuilds it from the
        /// restored fields.
        /// </summary>
        [NonSerialized( )]
        private GraphicsPath arrowPath;

        public ArrowContainer() : base()
        {
            Initialize();
        }

        public ArrowContainer(Surface parent) : base(parent)
        {
            // Red colour and thickness 2 are registered only when a parent surface is given.
            AddField(GetType(), FieldType.LINE_COLOR, Color.Red, true);
            AddField(GetType(), FieldType.LINE_THICKNESS, 2, true);

            Initialize();
        }

        [OnDeserialized()]
        private void ContainerDeserialized(StreamingContext context)
        {
            arrowPath = makeArrowPath();
            Initialize();
        }

        public override void Draw(Graphics graphics, Bitmap bmp, Zenvitor.Utils.Imaging.RenderMode rm)
        {
            // The path is null for a zero-length arrow or a negative thickness, and then nothing
            // is drawn.
            if(arrowPath == null)
            {
                return;
            }

            // Saving and restoring the state keeps the smoothing settings from leaking into later
            // drawing on the same Graphics.
            GraphicsState state = graphics.Save();
            graphics.SmoothingMode = SmoothingMode.AntiAlias;
            graphics.InterpolationMode = InterpolationMode.HighQualityBilinear;

            using (Region region = new Region(arrowPath))
            {
                Color color = GetFieldValueAsColor(FieldType.LINE_COLOR);
                using (Brush brush = new SolidBrush(color))
                {
                    graphics.FillRegion(brush, region);
                }
                using (Pen borderPen = new Pen(color))
                {
                    // Stroking the filled outline with a 1-pixel pen of the same colour gives the
                    // anti-aliased edge a solid border.
                    graphics.DrawPath(borderPen, arrowPath);
                }
            }

            graphics.Restore(state);
        }

        public override void ApplyBounds(RectangleF newBounds)
        {
            base.ApplyBounds(newBounds);
            arrowPath = makeArrowPath();
            // Invalidate after the rebuild, so the repaint uses the new shape.
            parent.Invalidate();
        }

        public override void OnLocateChanged()
        {
            base.OnLocateChanged();
            arrowPath = makeArrowPath();
        }

        public override bool ClickableAt(int x, int y)
        {
            if (arrowPath == null)
            {
                return false;
            }

            using (Region region = new Region(arrowPath))
            {
                // Hit testing uses the arrow's own region, so clicks inside the bounding box but
                // outside the arrow miss.
                return region.IsVisible(x, y);
            }
        }

        protected void Initialize()
        {
            FieldChanged += new FieldChangedEventHandler(ArrowContainer_FieldChanged);

            if (grippers != null)
            {
                // Every index from 0 to 7 except 0 and 4 is disabled.
                int[] remove = { 1, 2, 3, 5, 6, 7 };
                foreach (int idx in remove)
                {
                    grippers[idx].Enabled = false;
                }
            }
        }

        private void ArrowContainer_FieldChanged(object sender, FieldChangedEventArgs e)
        {
            // Only this container's own thickness changes rebuild the path; colour changes need no
            // new geometry.
            if (sender.Equals(this) && e.Field.FieldType == FieldType.LINE_THICKNESS)
            {
                arrowPath = makeArrowPath();
            }
        }

        private GraphicsPath makeArrowPath()
        {
            RectangleF rect = new RectangleF(Left, Top, Width, Height);
            // Despite its name, headLength holds the whole diagonal length of the arrow.
            float headLength = (float)Math.Sqrt(
                (rect.Right - rect.Left) * (rect.Right - rect.Left)
                + (rect.Bottom - rect.Top) * (rect.Bottom - rect.Top)
                );
            if (headLength == 0)
            {
                return null;
            }

            float lineThickness = GetFieldValueAsFloat(FieldType.LINE_THICKNESS);
            if (lineThickness < 0)
            {
                return null;
            }
            // Head width is three times the thickness, with a minimum of 10, and is capped at the
            // arrow length. For example, thickness 2 gives 10 and thickness 5 gives 15.
            float headWidth = (lineThickness * 3) > 10 ? (lineThickness * 3) : 10;
            if (headLength < headWidth)
            {
                headWidth = headLength;
            }

            GraphicsPath path = new GraphicsPath();
            PointF[] points = new PointF[6];

            points[0] = rect.Location;
            points[3] = new PointF(rect.Right, rect.Bottom);
            // Points 2 and 4 are the barbs, headWidth back from the tip and headWidth/2 to each
            // side. For example, from (0,0) to (100,0) with width 10, they come out as (90,5) and
            // (90,-5).
            points[2] = new PointF(
                points[3].X - headWidth / headLength / 2
                * (2 * points[3].X - 2 * points[0].X - points[0].Y + points[3].Y),
                points[3].Y - headWidth / headLength / 2
                * (2 * points[3].Y - 2 * points[0].Y + points[0].X - points[3].X)
                );
            points[4] = new PointF(
                points[3].X - headWidth / headLength / 2
                * (2 * points[3].X - 2 * points[0].X + points[0].Y - points[3].Y),
                points[3].Y - headWidth / headLength / 2
                * (2 * points[3].Y - 2 * points[0].Y - points[0].X + points[3].X)
                );
            // Points 1 and 5 lie a quarter and three quarters of the way along the barb line. In
            // the example they are (90,2.5) and (90,-2.5), so the shaft is 5 wide at the head and
            // narrows to the tail.
            points[1] = new PointF(
                points[2].X + (points[4].X - points[2].X) / 4,
                points[4].Y + (points[2].Y - points[4].Y) * 3 / 4);
            points[5] = new PointF(
                points[2].X + (points[4].X - points[2].X) * 3 / 4,
                points[4].Y + (points[2].Y - points[4].Y) / 4);
            path.AddLines(points);
            // The closing segment returns from point 5 to the tail at point 0.
            path.AddLine(points[5], points[0]);
            return path;
        }

        public override void CloneData(object srcObj)
        {
            base.CloneData(srcObj as DrawableContainer);
            arrowPath = makeArrowPath();
        }
    }
}
