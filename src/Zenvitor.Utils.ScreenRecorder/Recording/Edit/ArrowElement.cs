/*
 * A movable arrow annotation drawn as one filled and outlined polygon, running from the element's
 * top-left corner to a head at its bottom-right corner. Changes to location, size or the LineWidth
 * field rebuild the path, and LineColor rebuilds the brush and pen. Draw and ClickableAt do
 * nothing until a path exists.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    public class ArrowElement : EditElement
    {
        GraphicsPath arrowPath;

        Brush fillBrush;
        Pen borderPen;

        /// <summary>
        /// Field values start from the current shared EditConfig settings; the path stays null
        /// until location or size change.
        /// </summary>
        public ArrowElement()
            : base()
        {
            AddField("LineWidth", EditConfig.LineWidth);
            AddField("LineColor", EditConfig.LineColor);
            UpdateColor();
            this.CanMove = true;
        }

        public override void Draw(Graphics graphics)
        {
            if (arrowPath == null || fillBrush == null || borderPen == null)
                return;

            // Rendering settings are saved and restored so the anti-aliasing does not leak to
            // other elements drawn on the same Graphics.
            var graphicsState = graphics.Save();

            graphics.SmoothingMode = SmoothingMode.AntiAlias;
            graphics.InterpolationMode = InterpolationMode.HighQualityBilinear;
            using (var region = new Region(arrowPath))
            {
                graphics.FillRegion(fillBrush, region);
                graphics.DrawPath(borderPen, arrowPath);
            }
            graphics.Restore(graphicsState);
        }

        /// <summary>
        /// Hit testing uses the filled polygon, not the bounding rectangle.
        /// </summary>
        public override bool ClickableAt(int x, int y)
        {
            if (arrowPath != null)
            {
                using (var region = new Region(arrowPath))
                {
                    return region.IsVisible(x, y);
                }
            }
            return false;
        }

        protected override void OnLocationChanged()
        {
            base.OnLocationChanged();
            UpdateArrowPath();
        }

        protected override void OnSizeChanged()
        {
            base.OnSizeChanged();
            UpdateArrowPath();
        }

        protected override void OnFieldValueChanged(string fieldName)
        {
            base.OnFieldValueChanged(fieldName);
            switch (fieldName)
            {
                case "LineColor":
                    UpdateColor();
                    break;

                case "LineWidth":
                    UpdateArrowPath();
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Red is the starting value passed to the lookup; the pen is recolored in place while the
        /// brush is replaced.
        /// </summary>
        void UpdateColor()
        {
            var lineColor = Color.Red;
            GetFieldValueAs("LineColor", ref lineColor);
            fillBrush = new SolidBrush(lineColor);

            if (this.borderPen == null)
            {
                borderPen = new Pen(lineColor);
            }
            else
            {
                borderPen.Color = lineColor;
            }
        }

        void UpdateArrowPath()
        {
            var rectangle = new RectangleF(Left, Top, Width, Height);

            var distance = (float)Math.Sqrt((rectangle.Right - rectangle.Left) * (rectangle.Right - rectangle.Left) + (rectangle.Bottom - rectangle.Top) * (rectangle.Bottom - rectangle.Top));

            // A zero-length diagonal leaves the previous path in place.
            if (distance == 0)
                return;

            var lineWidth = 2;

            if (!GetFieldValueAs("LineWidth", ref lineWidth))
                return;

            // Head size is three times the line width, at least 10 and at most the arrow's length;
            // width 2 gives 6, which is raised to 10.
            var actuallWidth = (float)lineWidth * 3;
            if (actuallWidth < 10)
                actuallWidth = 10;

            if (actuallWidth > distance)
                actuallWidth = distance;

            var arrowPath = new GraphicsPath();

            var points = new PointF[6];

            points[0] = rectangle.Location;//起点
            points[3] = new PointF(rectangle.Right, rectangle.Bottom);//终点

            // Head base corners: with d the vector from start to tip and w the head size, each
            // corner lies w back from the tip along d and w/2 to either side. Example: start
            // (0,0), tip (30,40), distance 50 and w 10 give points[2] (20,35) and points[4]
            // (28,29), which are 10 apart around (24,32).
            points[2] = new PointF(points[3].X - (actuallWidth / distance / 2) * (2 * points[3].X - 2 * points[0].X - points[0].Y + points[3].Y),
                points[3].Y - (actuallWidth / distance / 2) * (2 * points[3].Y - 2 * points[0].Y + points[0].X - points[3].X));
            points[4] = new PointF(points[3].X - (actuallWidth / distance / 2) * (2 * points[3].X - 2 * points[0].X + points[0].Y - points[3].Y),
                points[3].Y - (actuallWidth / distance / 2) * (2 * points[3].Y - 2 * points[0].Y - points[0].X + points[3].X));

            // The shaft meets the head base a quarter of the way in from each corner, so it is
            // half the head's width where it joins and narrows to a point at the start.
            points[1] = new PointF(points[2].X + (points[4].X - points[2].X) / 4, points[4].Y + (points[2].Y - points[4].Y) * 3 / 4);
            points[5] = new PointF(points[2].X + (points[4].X - points[2].X) * 3 / 4, points[4].Y + (points[2].Y - points[4].Y) / 4);

            // Outline order is start, shaft edge, head corner, tip, other corner, other shaft
            // edge, then back to the start.
            arrowPath.AddLines(points);
            arrowPath.AddLine(points[5], points[0]);

            // The new path is stored before the old one is disposed, so the field never holds a
            // disposed path.
            var oldPath = this.arrowPath;
            this.arrowPath = arrowPath;
            if (oldPath != null)
                oldPath.Dispose();

        }
    }
}
