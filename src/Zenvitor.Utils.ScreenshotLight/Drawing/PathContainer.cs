using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// Base of the brush-like elements: the mouse track is kept as a path, and the bounds follow
    /// the path's bounds.
    /// </summary>
    [Serializable]
    internal abstract class PathContainer : DrawableContainer
    {
        [NonSerialized]
        protected GraphicsPath freehandPath = new GraphicsPath();
        /// <summary>True once drawing has ended and the bounds are final.</summary>
        protected bool isRecalculated;
        [NonSerialized]
        private Point lastPoint;

        protected PathContainer()
        {
        }

        protected PathContainer(Surface parent) : base(parent)
        {
        }

        public override bool HandleMouseDown(int x, int y)
        {
            lastPoint = new Point(x, y);
            freehandPath.Reset();
            freehandPath.AddLine(lastPoint, lastPoint);
            UpdateBounds();
            return true;
        }

        public override bool HandleMouseMove(int x, int y)
        {
            Point point = new Point(x, y);
            if (point != lastPoint)
            {
                freehandPath.AddLine(lastPoint, point);
                lastPoint = point;
                Invalidate();
                UpdateBounds();
                Invalidate();
            }
            return true;
        }

        public override void HandleMouseUp(int x, int y)
        {
            isRecalculated = true;
            UpdateBounds();
            Invalidate();
        }

        public override void MoveBy(int dx, int dy)
        {
            using (Matrix matrix = new Matrix())
            {
                matrix.Translate(dx, dy);
                freehandPath.Transform(matrix);
            }
            base.MoveBy(dx, dy);
        }

        public override Rectangle DrawingBounds
        {
            get
            {
                Rectangle rect = Rectangle.Round(freehandPath.GetBounds());
                int inflate = Gripper.SIDE_LENGTH + Math.Max(GetFieldValueAsInt(FieldType.LINE_THICKNESS), 1) * (int)Math.Ceiling(ShowScale / 100f);
                rect.Inflate(inflate, inflate);
                return rect;
            }
        }

        public override bool ClickableAt(int x, int y)
        {
            return DrawingBounds.Contains(x, y);
        }

        protected void DrawSelectionBorder(Graphics graphics)
        {
            DrawSelectionBorder(graphics, Rectangle.Round(freehandPath.GetBounds()));
        }

        /// <summary>The bounds are set without moving the path.</summary>
        private void UpdateBounds()
        {
            RectangleF bounds = freehandPath.GetBounds();
            base.ApplyBounds(bounds);
        }

        public override void ApplyBounds(RectangleF newBounds)
        {
        }

        /// <summary>
        /// Widens the stroke into the band the pen covers. Mono's GDI+ leaves a path as it is on
        /// Widen (GdipWidenPath is not implemented there), and the thin stroke encloses no area, so
        /// there the band is built from a disc at each point and a strip along each segment.
        /// </summary>
        protected static void WidenPath(GraphicsPath path, Pen pen)
        {
            if (Type.GetType("Mono.Runtime") == null)
            {
                path.Widen(pen);
                return;
            }
            path.Flatten();
            PointF[] points = path.PathPoints;
            float r = pen.Width / 2;
            using (Region band = new Region())
            using (GraphicsPath piece = new GraphicsPath())
            using (Matrix matrix = new Matrix())
            {
                band.MakeEmpty();
                for (int i = 0; i < points.Length; i++)
                {
                    PointF a = points[Math.Max(i - 1, 0)], b = points[i];
                    float length = (float)Math.Sqrt((b.X - a.X) * (b.X - a.X) + (b.Y - a.Y) * (b.Y - a.Y));
                    piece.Reset();
                    piece.AddEllipse(b.X - r, b.Y - r, 2 * r, 2 * r);
                    band.Union(piece);
                    if (length > 0)
                    {
                        float nx = (a.Y - b.Y) / length * r, ny = (b.X - a.X) / length * r;
                        piece.Reset();
                        piece.AddPolygon(new[] { new PointF(a.X + nx, a.Y + ny), new PointF(b.X + nx, b.Y + ny), new PointF(b.X - nx, b.Y - ny), new PointF(a.X - nx, a.Y - ny) });
                        band.Union(piece);
                    }
                }
                path.Reset();
                foreach (RectangleF scan in band.GetRegionScans(matrix))
                {
                    path.AddRectangle(scan);
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                freehandPath.Dispose();
            }
            base.Dispose(disposing);
        }
    }

    /// <summary>
    /// Base of the area elements whose look is their filters (highlight, blur, pixelate): they
    /// draw nothing of their own, except a border while selected for editing.
    /// </summary>
    [Serializable]
    internal abstract class FilterContainer : DrawableContainer
    {
        protected FilterContainer()
        {
        }

        protected FilterContainer(Surface parent) : base(parent)
        {
        }

        public override void Draw(Graphics graphics, Bitmap bmp, RenderMode renderMode)
        {
            if (Selected && renderMode == RenderMode.EDIT && !HideSelectionBorder)
            {
                DrawSelectionBorder(graphics, Bounds);
            }
        }
    }
}
