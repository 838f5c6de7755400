/*
 * Freehand highlighter that fills the stroke's outline, widened by a pen, with a half-transparent
 * brush. LineWidth sets the widen pen and HighlightColor the brush, and each is rebuilt when its
 * field changes.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    public class HighlighterElement : PathElement
    {
        /// <summary>
        /// The widen width is LineWidth times this factor, e.g. 5 gives 18 pixels.
        /// </summary>
        private readonly float LINE_WIDTH_FACTOR = 3.6F;
        private Brush fillBrush;
        private Pen widenPen;

        public HighlighterElement()
        {
            AddField("LineWidth", EditConfig.LineWidth);
            AddField("HighlightColor", EditConfig.HighlightColor);
            UpdateFillBrush();
            UpdatePenWidden();
        }

        public override void Draw(Graphics graphics)
        {
            if (fillBrush == null || widenPen == null || freehandPath == null || freehandPath.PointCount < 1)
            {
                return;
            }

            // Works on a copy because Widen replaces the path's own points, and freehandPath must
            // stay the thin stroke for the next paint.
            using (GraphicsPath path = new GraphicsPath(freehandPath.PathPoints, freehandPath.PathTypes))
            {
                path.Widen(widenPen);
                using (Region pathRegion = new Region(path))
                {
                    graphics.FillRegion(fillBrush, pathRegion);
                }
            }
        }

        protected override void OnFieldValueChanged(string fieldName)
        {
            base.OnFieldValueChanged(fieldName);
            switch (fieldName)
            {
                case "LineWidth":
                    UpdatePenWidden();
                    break;
                case "HighlightColor":
                    UpdateFillBrush();
                    break;
            }
        }

        private void UpdateFillBrush()
        {
            var tempBrush = fillBrush;
            Color color = Color.Yellow;
            GetFieldValueAs<Color>("HighlightColor", ref color);
            // Alpha 128 of 255 makes the fill about half transparent; yellow is kept when the
            // field is missing or not a Color.
            fillBrush = new SolidBrush(Color.FromArgb(128, color));

            if (tempBrush != null)
            {
                tempBrush.Dispose();
            }
        }

        private void UpdatePenWidden()
        {
            if (widenPen == null)
            {
                // The pen's color plays no part; only its width shapes the Widen result.
                widenPen = new Pen(Color.White);
            }
            int lineWidth = 2;
            // An unreadable width leaves the pen as it was, which is width 1 for a new pen.
            if (GetFieldValueAs<int>("LineWidth", ref lineWidth))
            {
                widenPen.Width = lineWidth * LINE_WIDTH_FACTOR;
            }
        }
    }
}
