/*
 * A cubic Bezier line element. While it is being drawn it shows as a straight line across its
 * bounds; on mouse up it switches to a curve whose four points start evenly spaced along that
 * diagonal. After that, each point can be grabbed by its square handle: mouse down records the
 * index and sets the parent's MoveLock, MoveOnSpecialPoint moves the point, and mouse up releases
 * it. Moving the element shifts all points, while applying new bounds recomputes them from
 * scratch. Line width, color, dash style, shadow and end caps come from the element's fields.
 */
using System;
using Zenvitor.Utils.Imaging;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.Serialization;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// Bezier container for drawing a bezier
    /// </summary>
    [Serializable]
    internal class BezierContainer : DrawableContainer
    {
        public static readonly int MAX_CLICK_DISTANCE_TOLERANCE = 10;
        /// <summary>
        /// Half the side of a control-point handle: squares are drawn 6 pixels wide and hit-tested
        /// over a 7-pixel span, since both ends of the test are inclusive.
        /// </summary>
        private static readonly int POINT_HALF_WIDTH = 3;
        /// <summary>
        /// Shared by every instance and every pen; SetPenCap only assigns it.
        /// </summary>
        private static readonly AdjustableArrowCap ARROW_CAP = new AdjustableArrowCap(3.5f, 3.5f);
        /// <summary>
        /// A 4x4 ellipse path turned into a line cap, built once in the static constructor.
        /// </summary>
        private static readonly CustomLineCap DOT_CAP;
        /// <summary>
        /// Start point, first control, second control and end point, in surface coordinates. They
        /// are not serialized, so after deserialization CalculatePoints rebuilds the evenly spaced
        /// default shape from the bounds.
        /// </summary>
        [NonSerialized]
        private Point[] pts = new[] { Point.Empty, Point.Empty, Point.Empty, Point.Empty };
        /// <summary>
        /// Index of the control point being dragged, or -1 when none is.
        /// </summary>
        private int movingIndex = -1;

        [NonSerialized]
        private Pen selectionBorderPen;
        /// <summary>
        /// False during the first drag. Draw, ClickableAt, DrawSelectionBorder, DrawingBounds and
        /// MoveOnSpecialPoint all behave differently until it is set.
        /// </summary>
        [NonSerialized]
        private bool createFinished;

        static BezierContainer()
        {
            // The path is only needed to build the cap, so it is disposed right afterwards.
            using (GraphicsPath graphicsPath = new GraphicsPath())
            {
                graphicsPath.AddEllipse(-2, -3, 4, 4);
                DOT_CAP = new CustomLineCap(graphicsPath, null);
            }
        }

        /// <summary>
        /// Creates an element without a surface and without registering any fields.
        /// </summary>
        public BezierContainer()
        {
            Initialize();
        }

        /// <summary>
        /// Fields are registered after Initialize. The defaults are thickness 2, red, solid, no
        /// shadow and no end caps.
        /// </summary>
        public BezierContainer(Surface parent) : base(parent)
        {
            Initialize();
            AddField(GetType(), FieldType.LINE_THICKNESS, 2, true);
            AddField(GetType(), FieldType.LINE_COLOR, Color.Red, true);
            AddField(GetType(), FieldType.LINE_STYLE, DashStyle.Solid, true);
            AddField(GetType(), FieldType.SHADOW, false, false);
            AddField(GetType(), FieldType.HEADEND_STYLE, HeadEndStyle.NONE, false);

        }

        /// <summary>
        /// Restores the non-serialized state in order: a new point array, grippers, layout, pen and
        /// points from the bounds. Creation is then marked finished so the curve is drawn.
        /// </summary>
        [OnDeserialized]
        void OnDeserialized(StreamingContext context)
        {
            pts = new[] { Point.Empty, Point.Empty, Point.Empty, Point.Empty };
            InitGrippers();
            DoLayout();
            Initialize();
            CalculatePoints();
            createFinished = true;
        }

        /// <summary>
        /// All resize grippers are turned off, so the curve is reshaped only through the point
        /// handles, and the handle pen is created.
        /// </summary>
        protected void Initialize()
        {
            DisableAllGrippers();
            selectionBorderPen = new Pen(Color.FromArgb(255, 84, 170, 212));
        }

        public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm)
        {
            // The graphics state is saved so the quality settings changed here are undone at the
            // end.
            GraphicsState state = graphics.Save();
            SetDrawingProperties(graphics);

            // Thickness scales with ShowScale, so 2 at 150 gives 3.0; a thickness of zero skips
            // both shadow and line.
            float lineThickness = GetFieldValueAsInt(FieldType.LINE_THICKNESS) * ShowScale / 100f;
            Color lineColor = GetFieldValueAsColor(FieldType.LINE_COLOR);
            bool shadow = GetFieldValueAsBool(FieldType.SHADOW);
            HeadEndStyle heads = (HeadEndStyle)GetFieldValue(FieldType.HEADEND_STYLE);

            if (lineThickness > 0.0f)
            {
                if (shadow)
                {
                    // The shadow is drawn first so the line is painted over it.
                    DrawShadow(graphics, lineThickness, heads);
                }
                using (Pen linePen = new Pen(lineColor, lineThickness))
                {
                    SetPenCap(heads, linePen);

                    linePen.DashStyle = GetFieldValueAsDashStyle(FieldType.LINE_STYLE);
                    if (createFinished)
                    {
                        graphics.DrawBezier(linePen, pts[0], pts[1], pts[2], pts[3]);
                    }
                    else
                    {
                        // During creation the preview is the straight diagonal of the bounds.
                        graphics.DrawLine(linePen, Left, Top, Left + Width, Top + Height);
                    }
                }
            }


            // draw the selection border
            if (Selected && rm == RenderMode.EDIT)
            {
                // The rectangle argument is ignored by the override below.
                DrawSelectionBorder(graphics, Rectangle.Empty);
            }

            graphics.Restore(state);
        }

        /// <summary>
        /// Ends the creation drag; from now on the element is drawn and hit-tested as a curve.
        /// </summary>
        public override void HandleMouseUp(int x, int y)
        {
            createFinished = true;
        }

        /// <summary>
        /// Any bounds change, such as a resize, rebuilds the points from the new bounds and
        /// discards dragged control-point positions.
        /// </summary>
        public override void ApplyBounds(RectangleF newBounds)
        {
            base.ApplyBounds(newBounds);
            CalculatePoints();
        }

        /// <summary>
        /// All four points shift with the bounds, so the curve keeps its shape.
        /// </summary>
        public override void MoveBy(int dx, int dy)
        {
            base.MoveBy(dx, dy);
            pts[0].Offset(dx, dy);
            pts[1].Offset(dx, dy);
            pts[2].Offset(dx, dy);
            pts[3].Offset(dx, dy);
        }

        /// <summary>
        /// Not clickable while being created. Handles are checked first; otherwise the curve
        /// outline is tested with a pen 5 pixels wider than the line, so thickness 2 at ShowScale
        /// 100 gives a 7-pixel hit band.
        /// </summary>
        public override bool ClickableAt(int x, int y)
        {
            if (!createFinished) return false;

            if (CheckCursorInPoints(x, y) != -1)
            {
                return true;
            }

            float lineThickness = GetFieldValueAsInt(FieldType.LINE_THICKNESS) * ShowScale / 100f;
            lineThickness += 5;

            if (lineThickness > 0)
            {
                using (Pen bigPen = new Pen(Color.White))
                {
                    bigPen.Width = lineThickness;
                    using (GraphicsPath gp = new GraphicsPath())
                    {
                        gp.AddBezier(pts[0], pts[1], pts[2], pts[3]);
                        return gp.IsOutlineVisible(x, y, bigPen);
                    }
                }
            }

            return false;
        }

        protected override ScaleProcessor.IDoubleProcessor GetAngleRoundProcessor()
        {
            return ScaleProcessor.LineAngleRoundBehavior.Instance;
        }

        /// <summary>
        /// Draws dotted lines from the start point to the first control point and from the end
        /// point to the second, then a handle square on each of the four points.
        /// </summary>
        protected override void DrawSelectionBorder(Graphics g, Rectangle rect)
        {
            if (!createFinished) return;

            selectionBorderPen.DashStyle = DashStyle.Dot;
            g.DrawLine(selectionBorderPen, pts[0], pts[1]);
            g.DrawLine(selectionBorderPen, pts[3], pts[2]);

            selectionBorderPen.DashStyle = DashStyle.Solid;
            foreach (Point p in pts)
            {
                g.DrawRectangle(selectionBorderPen, new Rectangle(p.X - POINT_HALF_WIDTH, p.Y - POINT_HALF_WIDTH, POINT_HALF_WIDTH * 2, POINT_HALF_WIDTH * 2));
            }
        }

        /// <summary>
        /// Returns the index of the first point whose handle square contains (x, y), edges
        /// included, or -1. Where handles overlap, the lowest index wins.
        /// </summary>
        private int CheckCursorInPoints(int x, int y)
        {
            for (int i = 0; i < pts.Length; i++)
            {
                if(x >= pts[i].X - POINT_HALF_WIDTH && x <= pts[i].X + POINT_HALF_WIDTH && y >= pts[i].Y - POINT_HALF_WIDTH && y <= pts[i].Y + POINT_HALF_WIDTH)
                {
                    return i;
                }
            }

            return -1;
        }

        public override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            // Grabbing a handle sets MoveLock on the parent until OnMouseUp clears it.
            movingIndex = CheckCursorInPoints(e.X, e.Y);
            if (movingIndex != -1)
            {
                parent.MoveLock = true;
            }
        }

        public override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if(movingIndex != -1)
            {
                movingIndex = -1;
                parent.MoveLock = false;
            }
        }

        public override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            // Shows a hand cursor over a handle; elsewhere the base cursor is kept.
            if(CheckCursorInPoints(e.X, e.Y) != -1)
            {
                parent.Cursor = Cursors.Hand;
            }
        }

        /// <summary>
        /// Get the bounds which include all control points
        /// </summary>
        public override Rectangle DrawingBounds
        {
            get
            {
                // Control points can lie off the curve, so the box spans all four plus the handle
                // margin. Points with x from 10 to 50 and y from 20 to 80 give left 7, top 17,
                // right 53 and bottom 83.
                if (!createFinished) return base.DrawingBounds;

                int x1 = pts[0].X, x2 = pts[0].X, y1 = pts[0].Y, y2 = pts[0].Y;
                for (int i = 1; i < pts.Length; i++)
                {
                    if (pts[i].X < x1) x1 = pts[i].X;
                    if (pts[i].X > x2) x2 = pts[i].X;
                    if (pts[i].Y < y1) y1 = pts[i].Y;
                    if (pts[i].Y > y2) y2 = pts[i].Y;
                }
                return Rectangle.FromLTRB(x1 - POINT_HALF_WIDTH, y1 - POINT_HALF_WIDTH, x2 + POINT_HALF_WIDTH, y2 + POINT_HALF_WIDTH);
            }
        }

        /// <summary>
        /// Moves the grabbed point to pt and returns true so the caller treats the move as handled.
        /// Returns false when nothing is grabbed or creation is unfinished.
        /// </summary>
        public override bool MoveOnSpecialPoint(Point pt)
        {
            if(createFinished && movingIndex != -1)
            {
                pts[movingIndex].X = pt.X;
                pts[movingIndex].Y = pt.Y;
                Invalidate();

                return true;
            }

            return false;
        }

        /// <summary>
        /// Places the points at 0, 1/3, 2/3 and the full length of the bounds diagonal, using
        /// integer division. Left 10, Top 20, Width 90, Height 60 gives (10,20), (40,40), (70,60)
        /// and (100,80).
        /// </summary>
        private void CalculatePoints()
        {
            pts[0].X = Left;
            pts[0].Y = Top;
            pts[1].X = Width / 3 + Left;
            pts[1].Y = Height / 3 + Top;
            pts[2].X = Width * 2 / 3 + Left;
            pts[2].Y = Height * 2 / 3 + Top;
            pts[3].X = Width + Left;
            pts[3].Y = Height + Top;
        }

        /// <summary>
        /// Start and end caps are set independently; NONE or any other unmatched value leaves the
        /// pen's default caps.
        /// </summary>
        private void SetPenCap(HeadEndStyle heads, Pen pen)
        {
            if (heads == HeadEndStyle.ARROW_BOTH || heads == HeadEndStyle.ARROW_BEGIN)
            {
                pen.CustomStartCap = ARROW_CAP;
            }
            if (heads == HeadEndStyle.ARROW_BOTH || heads == HeadEndStyle.ARROW_END)
            {
                pen.CustomEndCap = ARROW_CAP;
            }
            if (heads == HeadEndStyle.DOT_BOTH || heads == HeadEndStyle.DOT_BEGIN)
            {
                pen.CustomStartCap = DOT_CAP;
            }
            if (heads == HeadEndStyle.DOT_BOTH || heads == HeadEndStyle.DOT_END)
            {
                pen.CustomEndCap = DOT_CAP;
            }
        }

        private void SetDrawingProperties(Graphics graphics)
        {
            graphics.SmoothingMode = SmoothingMode.HighQuality;
            graphics.InterpolationMode = InterpolationMode.HighQualityBilinear;
            graphics.CompositingQuality = CompositingQuality.HighQuality;
            graphics.PixelOffsetMode = PixelOffsetMode.None;
        }

        /// <summary>
        /// Draws five passes offset 1 to 5 pixels down and to the right, with alpha falling by 20
        /// each time: 100, 80, 60, 40, 20.
        /// </summary>
        private void DrawShadow(Graphics graphics, float lineThickness, HeadEndStyle heads)
        {
            int basealpha = 100;
            int alpha = basealpha;
            int steps = 5;
            for (int i = 1; i <= steps; i++)
            {
                using (Pen shadowPen = new Pen(Color.FromArgb(alpha, 100, 100, 100), lineThickness))
                {
                    SetPenCap(heads, shadowPen);
                    if (!createFinished)
                    {
                        graphics.DrawLine(shadowPen, Left + i, Top + i, Left + i + Width, Top + i + Height);
                    }
                    else
                    {
                        graphics.DrawBezier(shadowPen, pts[0].X + i, pts[0].Y + i, pts[1].X + i, pts[1].Y + i, pts[2].X + i, pts[2].Y + i, pts[3].X + i, pts[3].Y + i);
                    }
                    alpha -= basealpha / steps;
                }
            }
        }

        /// <summary>
        /// Copies the four points by value from a BezierContainer source. Creation is then marked
        /// finished, so the copy draws as a curve even when the source is another type.
        /// </summary>
        public override void CloneData(object srcObj)
        {
            base.CloneData(srcObj);
            if (srcObj is BezierContainer bc)
            {
                for (int i = 0; i < 4; i++)
                {
                    pts[i] = bc.pts[i];
                }
            }

            createFinished = true;
        }
    }
}
