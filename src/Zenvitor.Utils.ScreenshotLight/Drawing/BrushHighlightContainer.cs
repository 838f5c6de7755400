/*
 * A highlighter brush stroke that paints nothing itself. The stroke recorded by the PathContainer
 * base is widened to the brush thickness and handed as a region to a BrushHighlightFilter, which
 * is applied inside that region. The filter is created or updated from the highlight color field
 * and kept as the first filter. A stroke runs from mouse down until mouse up or until the pointer
 * leaves the canvas. The element cannot be moved, copied, rotated, clicked or drawn outside the
 * canvas.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.Serialization;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.ScreenshotLight.Drawing.Filters;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    [Serializable]
    internal class BrushHighlightContainer : PathContainer
    {
        /// <summary>
        /// One pen is shared by all instances; its Width is set just before each widening.
        /// </summary>
        [NonSerialized]
        private static Pen widenPen = new Pen(Color.White);

        /// <summary>
        /// True except during an active stroke; moves are ignored while it is true.
        /// </summary>
        [NonSerialized]
        private bool drawingFinished = true;

        /// <summary>
        /// The defaults are thickness 12 and a yellow highlight.
        /// </summary>
        public BrushHighlightContainer(Surface parent) : base(parent)
        {
            AddField(GetType(), FieldType.LINE_THICKNESS, 12, false);
            AddField(GetType(), FieldType.HIGHLIGHT_COLOR, Color.Yellow, true);
            InitializeThis();
        }

        /// <summary>
        /// Restores the flags, the field handler and the filter after deserialization.
        /// </summary>
        [OnDeserialized]
        void OnDeserialized(StreamingContext context)
        {
            InitializeThis();
        }

        /// <summary>
        /// Shared by construction and deserialization; the filter is set up after the handler is
        /// attached.
        /// </summary>
        private void InitializeThis()
        {
            CanMove = false;
            CanDrawOutsideCanvas = false;
            CanCopy = false;
            CanRotate = false;
            drawingFinished = true;

            FieldChanged += BrushHighlightContainer_FieldChanged;
            ConfigurePreparedFilters();
            widenPen.DashCap = DashCap.Round;
        }

        private void BrushHighlightContainer_FieldChanged(object sender, FieldChangedEventArgs e)
        {
            // Reacts only to changes of this element's own highlight color.
            if (sender.Equals(this) && e.Field.FieldType == FieldType.HIGHLIGHT_COLOR)
            {
                ConfigurePreparedFilters();
            }
        }

        public override void DrawContent(Graphics graphics, Bitmap bmp, RenderMode renderMode, Rectangle clipRectangle)
        {
            // Only invalidate intersecting area in the parent bitmap for performance improvement.
            if (clipRectangle.Width <= 0 || clipRectangle.Height <= 0 || !HasFilters)
            {
                return;
            }

            // Nothing is drawn unless the first filter is a BrushHighlightFilter.
            var filter = Filters[0] as BrushHighlightFilter;
            if (filter == null)
            {
                return;
            }
            // The recorded path is copied, so widening leaves freehandPath untouched.
            using (GraphicsPath path = new GraphicsPath(freehandPath.PathPoints, freehandPath.PathTypes))
            {
                int lineThickness = GetFieldValueAsInt(FieldType.LINE_THICKNESS);
                if (lineThickness <= 0)
                {
                    lineThickness = 12;
                }
                // A thickness of zero or less falls back to 12, and the width scales with
                // ShowScale, so 12 at 50 gives 6.
                widenPen.Width = lineThickness * ShowScale / 100f;
                WidenPath(path, widenPen);
                using (Region region = new Region(path))
                {
                    filter.ApplyRegion = region;
                    Rectangle brushRect = Rectangle.Round(filter.ApplyRegion.GetBounds(graphics));
                    // The filter works only on the region's bounds clipped to the area being
                    // redrawn.
                    brushRect.Intersect(clipRectangle);
                    filter.Apply(graphics, bmp, brushRect, renderMode);
                }
            }
        }

        public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm)
        {
            // Don't draw as we have a filter
            return;
        }

        /// <summary>
        /// This is needed so that this element can't be clicked or dragged
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        public override bool ClickableAt(int x, int y)
        {
            return false;
        }

        public override bool HandleMouseDown(int mouseX, int mouseY)
        {
            // Starts a stroke before the base records the first point.
            drawingFinished = false;
            return base.HandleMouseDown(mouseX, mouseY);
        }

        public override bool HandleMouseMove(int mouseX, int mouseY)
        {
            if (drawingFinished)
            {
                return true;
            }

            // Handle case where mouse exists, but keeps moving
            if (!parent.CanvasRectangle.Contains(mouseX, mouseY))
            {
                // Leaving the canvas ends the stroke; later moves are ignored until the next mouse
                // down.
                drawingFinished = true;
                return true;
            }
            return base.HandleMouseMove(mouseX, mouseY);
        }

        public override void HandleMouseUp(int mouseX, int mouseY)
        {
            drawingFinished = true;
        }

        /// <summary>
        /// Make sure the filter has the corrects properties
        /// </summary>
        private void ConfigurePreparedFilters()
        {
            // An existing HighlightFilter in first place is updated in place. Otherwise every
            // filter is removed and a new BrushHighlightFilter is added, which keeps its own color
            // when the field is Color.Empty.
            var color = GetFieldValueAsColor(FieldType.HIGHLIGHT_COLOR);
            if (Filters.Count > 0)
            {
                var filter = Filters[0] as HighlightFilter;
                // If the filter is a HighlightFilter and it is the "prepared" filter we can update. 
                if (filter != null)
                {
                    filter.HightlightColor = color;
                    return;
                }
                // All other filters are removed so the new filter ends up first.
                while (Filters.Count > 0)
                {
                    RemoveFilter(Filters[0]);
                }
            }
            BrushHighlightFilter preparedFilter = new BrushHighlightFilter(this);
            if (color != Color.Empty)
            {
                preparedFilter.HightlightColor = color;
            }
            AddFilter(preparedFilter);
        }
    }
}
