/*
 * Rectangle outline annotation drawn on DrawingBounds. The LineWidth and LineColor fields feed a
 * drawing pen and a wider hit-test pen, both protected so EllipseElement can reuse them. Both pens
 * are refreshed when those fields change.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    public class RectangleElement : EditElement
    {
        protected Pen drawingPen = new Pen(Color.Red, 2);
        /// <summary>
        /// Hit-test pen, set to LineWidth plus 8; e.g. width 3 gives 11, so clicks within about 5
        /// pixels of the border hit while the interior does not.
        /// </summary>
        protected Pen widdenPen = new Pen(Color.White, 2);

        public RectangleElement()
        {
            AddField("LineWidth", EditConfig.LineWidth);
            AddField("LineColor", EditConfig.LineColor);

            // Must follow AddField, since it reads those fields; a missing or mistyped field keeps
            // the defaults above.
            UpdateDrawingPen(true, true);

            CanMove = true;
        }

        public override void Draw(Graphics graphics)
        {
            var mode = graphics.SmoothingMode;
            // The previous smoothing mode is restored afterwards so other drawing keeps its
            // setting.
            graphics.SmoothingMode = SmoothingMode.AntiAlias;
            if (drawingPen != null && drawingPen.Width > 0)
            {
                graphics.DrawRectangle(drawingPen, DrawingBounds);
            }
            graphics.SmoothingMode = mode;
        }

        public override bool ClickableAt(int x, int y)
        {
            using (GraphicsPath path = new GraphicsPath())
            {
                path.AddRectangle(DrawingBounds);
                return path.IsOutlineVisible(x, y, widdenPen);
            }
        }

        protected override void OnFieldValueChanged(string fieldName)
        {
            base.OnFieldValueChanged(fieldName);
            switch (fieldName)
            {
                // A color change touches only the drawing pen; a width change updates both pens.
                case "LineColor":
                    UpdateDrawingPen(true, false);
                    break;
                case "LineWidth":
                    UpdateDrawingPen(false, true);
                    break;
            }
        }

        private void UpdateDrawingPen(bool updateColor, bool updateWidth)
        {
            if (updateColor)
            {
                Color color = Color.Red;
                if (GetFieldValueAs<Color>("LineColor", ref color))
                {
                    drawingPen.Color = color;
                }
            }
            if (updateWidth)
            {
                int lineWidth = 2;
                if (GetFieldValueAs<int>("LineWidth", ref lineWidth))
                {
                    drawingPen.Width = lineWidth;
                    widdenPen.Width = lineWidth + 8;
                }
            }
        }
    }
}
