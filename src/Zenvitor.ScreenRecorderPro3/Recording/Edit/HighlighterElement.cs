/*
 * Translucent highlighter stroke. PathElement collects and smooths the pointer points, and Draw
 * strokes the resulting path geometries, plus any pending Shift-constrained segment, with a wide
 * semi-transparent pen built from LineWidth and HighlightColor.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit {
    public class HighlighterElement : PathElement {
        /// <summary>
        /// Highlighter strokes are this many times the configured LineWidth, so LineWidth 2 gives
        /// an 8-unit pen.
        /// </summary>
        private readonly double LINE_WIDTH_FACTOR = 4;
        private Pen drawingPen;

        public HighlighterElement() {
            AddField("LineWidth", EditConfig.LineWidth);
            AddField("HighlightColor", EditConfig.HighlightColor);
            UpdateDrawingPen();
            BeSmooth = true;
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

            // Only the pen is rebuilt here; the change appears on the next Draw.
            if (fieldName == "LineWidth" || fieldName == "HighlightColor") {
                UpdateDrawingPen();
            }
        }

        private void UpdateDrawingPen() {
            // Yellow and 2 are used if GetFieldValueAs leaves the ref arguments unchanged.
            Color color = Colors.Yellow;
            GetFieldValueAs<Color>("HighlightColor", ref color);

            int lineWidth = 2;
            GetFieldValueAs<int>("LineWidth", ref lineWidth);

            // The field color's own alpha is replaced by 0x80, so the stroke is about half opaque
            // whichever color is chosen.
            drawingPen = new Pen(new SolidColorBrush(Color.FromArgb(0x80, color.R, color.G, color.B)), lineWidth * LINE_WIDTH_FACTOR);
        }
    }
}
