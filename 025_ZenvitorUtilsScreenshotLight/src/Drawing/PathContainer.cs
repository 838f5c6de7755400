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
            Rectangle rect = DrawingBounds;
            return rect.Contains(x, y);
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
