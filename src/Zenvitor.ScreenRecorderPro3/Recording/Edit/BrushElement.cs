/*
 * Freehand pen annotation. The PathElement base collects pointer points and turns them into Bezier
 * path geometries. Draw strokes every one of them, plus any pending Shift-constrained straight
 * segment, with a pen built from the LineWidth and LineColor fields.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit {
    public class BrushElement : PathElement {
        private Pen drawingPen;

        public BrushElement() {
            AddField("LineWidth", EditConfig.LineWidth);
            AddField("LineColor", EditConfig.LineColor);
            // Raises the minimum spacing between recorded points in the base from more than 1 unit
            // to more than 4.
            BeSmooth = true;

            UpdateDrawingPen();
        }

        public override void Draw() {
            List<PathGeometry> pathes = GetPathes();

            if (pathes != null && pathes.Count > 0) {
                using (DrawingContext dc = this.Visual.RenderOpen()) {
                    foreach (var path in pathes) {
                        dc.DrawGeometry(null, drawingPen, path);
                    }
                    if (ShiftCurrentPoint != null) {
                        if (ShiftDownPoint != null) {
                            dc.DrawLine(drawingPen, (Point)ShiftDownPoint, (Point)ShiftCurrentPoint);
                        }
                    }
                }
            }
        }

        protected override void OnFieldValueChanged(string fieldName) {
            base.OnFieldValueChanged(fieldName);

            // Only the pen is rebuilt and nothing is redrawn here, so the new style appears on the
            // next Draw.
            if (fieldName == "LineColor" || fieldName == "LineWidth") {
                UpdateDrawingPen();
            }
        }

        private void UpdateDrawingPen() {
            // Red and 2 are used if GetFieldValueAs leaves the ref arguments unchanged.
            Color color = Colors.Red;
            GetFieldValueAs<Color>("LineColor", ref color);

            int lineWidth = 2;
            GetFieldValueAs<int>("LineWidth", ref lineWidth);

            drawingPen = new Pen(new SolidColorBrush(color), lineWidth);
        }
    }
}
