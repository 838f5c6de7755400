/*
 * Rectangle annotation drawn over the normalized DrawingBounds. Depending on the Fill field it is
 * filled with a LineColor brush or outlined with a pen of LineWidth. Subclasses reuse the pen,
 * brush and IsFilled.
 */
using System.Windows;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit {
    public class RectangleElement : EditElement {
        protected Pen drawingPen;
        protected Brush drawingBrush;

        protected bool IsFilled {
            get {
                bool fill = false;
                // True only if Fill can be read as a bool and is true. It is read on every Draw,
                // so a Fill change needs no rebuild in OnFieldValueChanged.
                return GetFieldValueAs<bool>("Fill", ref fill) && fill;
            }
        }

        public RectangleElement() {
            AddField("LineWidth", EditConfig.LineWidth);
            AddField("LineColor", EditConfig.LineColor);
            AddField("Fill", EditConfig.Fill);

            UpdateDrawingBrushPen();

            CanMove = true;
        }

        public override void Draw() {
            using (DrawingContext dc = this.Visual.RenderOpen()) {
                if (IsFilled) {
                    dc.DrawRectangle(drawingBrush, null, DrawingBounds);
                } else {
                    dc.DrawRectangle(null, drawingPen, DrawingBounds);
                }
            }
        }

        protected override void OnFieldValueChanged(string fieldName) {
            base.OnFieldValueChanged(fieldName);

            if (fieldName == "LineColor" || fieldName == "LineWidth") {
                UpdateDrawingBrushPen();
            }
        }

        private void UpdateDrawingBrushPen() {
            Color color = Colors.Red;
            GetFieldValueAs<Color>("LineColor", ref color);

            int lineWidth = 2;
            GetFieldValueAs<int>("LineWidth", ref lineWidth);

            // The pen strokes with the same brush object that fills, so both use LineColor.
            drawingBrush = new SolidColorBrush(color);
            drawingPen = new Pen(drawingBrush, lineWidth);
        }
    }
}
