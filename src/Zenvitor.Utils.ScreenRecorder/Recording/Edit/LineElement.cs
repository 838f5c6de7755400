/*
 * Straight line annotation drawn from (Left,Top) to (Right,Bottom) of the element's bounds. The
 * LineWidth and LineColor fields feed a drawing pen and a wider hit-test pen, and both pens are
 * refreshed when those fields change.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    public class LineElement : EditElement
    {
        private Pen drawingPen = new Pen(Color.Red, 2);
        /// <summary>
        /// Hit-test pen, set to LineWidth plus 6; e.g. width 2 gives 8, so clicks within about 4
        /// pixels of the centre line hit.
        /// </summary>
        private Pen widdenPen = new Pen(Color.White, 2);

        public LineElement()
        {
            AddField("LineWidth", EditConfig.LineWidth);
            AddField("LineColor", EditConfig.LineColor);

            // Runs after AddField because it reads those fields; until then the pens keep the
            // defaults above.
            UpdateDrawingPen(true, true);
            CanMove = true;
        }

        public override void Draw(Graphics graphics)
        {
            // The smoothing mode is restored so later drawing on the same Graphics keeps its own
            // setting.
            var mode = graphics.SmoothingMode;
            graphics.SmoothingMode = SmoothingMode.AntiAlias;
            if (drawingPen != null && drawingPen.Width > 0)
            {
                graphics.DrawLine(drawingPen, Left, Top, Right, Bottom);
            }
            graphics.SmoothingMode = mode;
        }

        public override bool ClickableAt(int x, int y)
        {
            using (GraphicsPath path = new GraphicsPath())
            {
                path.AddLine(Left, Top, Left+Width, Top+Height);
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
                    widdenPen.Width = lineWidth + 6;
                }
            }
        }
    }
}
