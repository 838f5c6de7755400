/*
 * A freehand stroke drawn along the base class's freehandPath with one reusable pen. The pen's
 * color and width follow the LineColor and LineWidth fields, which start from the shared
 * EditConfig values.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    public class BrushElement : PathElement
    {
        /// <summary>
        /// Red and width 2 are only the starting pen; the constructor overwrites both from the
        /// fields.
        /// </summary>
        Pen drawingPen = new Pen(Color.Red, 2);

        public BrushElement()
            : base()
        {
            AddField("LineWidth", EditConfig.LineWidth);
            AddField("LineColor", EditConfig.LineColor);
            UpdateDrawingPen(true, true);
        }

        public override void Draw(Graphics graphics)
        {
            var state = graphics.Save();
            SetDrawGraphicsMode(graphics);
            // A pen width of 0 or less skips drawing, though the graphics state is still restored.
            if (drawingPen != null && drawingPen.Width > 0)
                graphics.DrawPath(drawingPen, freehandPath);
            graphics.Restore(state);
        }

        protected override void OnFieldValueChanged(string fieldName)
        {
            base.OnFieldValueChanged(fieldName);
            switch (fieldName)
            {
                case "LineColor":
                    UpdateDrawingPen(true, false);
                    break;

                case "LineWidth":
                    UpdateDrawingPen(false, true);
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// High-quality settings smooth the stroke's edges; Draw restores the previous state
        /// afterwards.
        /// </summary>
        void SetDrawGraphicsMode(Graphics graphics)
        {
            graphics.SmoothingMode = SmoothingMode.HighQuality;
            graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
            graphics.CompositingQuality = CompositingQuality.HighQuality;
            graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;
        }

        /// <summary>
        /// Only the requested property is refreshed, and a field that cannot be read leaves the
        /// pen's current color or width unchanged.
        /// </summary>
        private void UpdateDrawingPen(bool updateColor, bool updateWidth)
        {
            if (updateColor)
            {
                var lineColor = Color.Red;
                if (GetFieldValueAs("LineColor", ref lineColor))
                {
                    drawingPen.Color = lineColor;
                }
            }

            if (updateWidth)
            {
                var lineWidth = 2;
                if (this.GetFieldValueAs("LineWidth", ref lineWidth))
                {
                    drawingPen.Width = lineWidth;
                }
            }
        }
    }
}
