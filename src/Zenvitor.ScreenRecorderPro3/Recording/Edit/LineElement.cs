/*
 * Straight-line annotation from (Left, Top) to (Right, Bottom), stroked with a pen that is rebuilt
 * whenever LineWidth or LineColor changes. It is movable but is not redrawn on click.
 */
using System.Windows;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit
{
    public class LineElement : EditElement
    {
        private Pen drawingPen;
        public LineElement()
        {
            this.AddField("LineWidth", EditConfig.LineWidth);
            this.AddField("LineColor", EditConfig.LineColor);

            UpdateDrawingPen();

            this.CanMove = true;
        }

        public override void Draw()
        {
            using (DrawingContext dc = this.Visual.RenderOpen())
            {
                // Uses the raw signed Width and Height rather than DrawingBounds, so a negative
                // size keeps the line's direction.
                dc.DrawLine(this.drawingPen, new Point(Left, Top), new Point(Right, Bottom));
            }
        }

        protected override void OnFieldValueChanged(string fieldName)
        {
            base.OnFieldValueChanged(fieldName);

            if (fieldName == "LineColor" || fieldName == "LineWidth")
            {
                UpdateDrawingPen();
            }
        }

        private void UpdateDrawingPen()
        {
            // Red and 2 are used if GetFieldValueAs leaves the ref arguments unchanged.
            Color color = Colors.Red;
            GetFieldValueAs<Color>("LineColor", ref color);

            int lineWidth = 2;
            GetFieldValueAs<int>("LineWidth", ref lineWidth);

            drawingPen = new Pen(new SolidColorBrush(color), lineWidth);
        }
    }
}
