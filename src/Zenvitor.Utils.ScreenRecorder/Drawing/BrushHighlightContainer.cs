/*
 * A freehand highlighter stroke. The base PathContainer records the mouse path, and highlighting
 * is applied only inside the region formed by widening that path with a pen. Draw does nothing;
 * the visible result comes from DrawContent, which applies the first filter to the widened region
 * cut to the clip rectangle. Changes to HIGHLIGHT_COLOR reconfigure the filter list. Releasing the
 * mouse flattens the stroke into the image at once.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using Zenvitor.Utils.ScreenRecorder.Imaging;
using System.Runtime.Serialization;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
    [Serializable]
    internal class BrushHighlightContainer : PathContainer 
    {
        [NonSerialized]
        bool drawingFinished = true;
        /// <summary>
        /// A single static pen shared by all instances; its width is overwritten at each
        /// DrawContent call.
        /// </summary>
        static Pen widenPen = new Pen(Color.White, RecorderConfig.EditHightlightBrushWidth);

        public BrushHighlightContainer(Surface parent) : base(parent)
        {
            AutoFlatten = true;
            AddField(GetType(), FieldType.LINE_THICKNESS, 3, true);
            AddField(GetType(), FieldType.HIGHLIGHT_COLOR, Color.Yellow, true);
            InitializeThis();
        }

        [OnDeserialized()]
        private void OnDeserialized(StreamingContext context) 
        {
            InitializeThis();
        }

        /// <summary>
        /// Shared by the constructor and deserialization, since event subscriptions are not
        /// serialized and must be restored.
        /// </summary>
        private void InitializeThis() 
        {
            CanMove = false;
            CanDrawOutsideCanvas = false;
            CanCopy = false;
            CanRotate = false;
            drawingFinished = true;
            FieldChanged += new FieldChangedEventHandler(BrushHighlightContainer_FieldChanged);
            ConfigurePreparedFilters();
            
        }

        private void BrushHighlightContainer_FieldChanged(object sender, FieldChangedEventArgs e) 
        {
            // Reacts only to this element's own field changes.
            if (sender.Equals(this)) 
            {
                if (e.Field.FieldType == FieldType.HIGHLIGHT_COLOR) 
                {
                    ConfigurePreparedFilters();
                }
            }
        }

        /// <summary>
        /// Returns early for an empty clip, no filters, or a first filter that is not a
        /// BrushHighlightFilter. The pen width scales with ShowScale as a percentage; for example,
        /// a configured width of 20 at ShowScale 150 gives 30.
        /// </summary>
        public override void DrawContent(Graphics graphics, Bitmap bmp, RenderMode renderMode, Rectangle clipRectangle) 
        {
            if (clipRectangle.Width == 0 || clipRectangle.Height == 0) 
            {//剪裁矩形为0
                return;
            }

            if (Filters.Count == 0) 
            {
                return;
            }
            //判断是否是刷子亮那.
            if (!(Filters[0] is BrushHighlightFilter)) 
            {
                return;
            }
            BrushHighlightFilter highlightFilter = (BrushHighlightFilter)Filters[0];

            // Works on a copy because Widen changes the path it is called on, and freehandPath
            // must stay as drawn.
            GraphicsPath sizedPath = new GraphicsPath(freehandPath.PathPoints, freehandPath.PathTypes);
            widenPen.Width = RecorderConfig.EditHightlightBrushWidth * this.ShowScale / 100f;
            sizedPath.Widen(widenPen);
            highlightFilter.ApplyRegion = new Region(sizedPath);

            // Applying only within the region bounds that overlap the clip limits the filter to
            // the pixels actually being repainted.
            Rectangle regionRect = Rectangle.Round(highlightFilter.ApplyRegion.GetBounds(graphics));
            regionRect.Intersect(clipRectangle);
            highlightFilter.Apply(graphics, bmp, regionRect, renderMode);
            sizedPath.Dispose();
        }

        public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm)
        {

        }

        /// <summary>
        /// Always false, so clicks never hit this element once drawn.
        /// </summary>
        public override bool ClickableAt(int x, int y) 
        {
            return false;
        }

        public override bool HandleMouseDown(int mouseX, int mouseY) 
        {
            drawingFinished = false;
            return base.HandleMouseDown(mouseX, mouseY);
        }

        public override bool HandleMouseMove(int mouseX, int mouseY) 
        {
            if (drawingFinished) 
            {
                return true;
            }
            // Leaving the canvas ends the stroke; later moves are ignored until the next mouse
            // down.
            if (!parent.CanvasRectangle.Contains(mouseX, mouseY)) 
            {
                drawingFinished = true;
                return true;
            }
            return (base.HandleMouseMove(mouseX, mouseY));
        }

        public override void HandleMouseUp(int mouseX, int mouseY) 
        {
            drawingFinished = true;
            parent.FlattenElement(this);
        }

        /// <summary>
        /// An existing HighlightFilter at index 0 is only recolored. Otherwise, all filters are
        /// removed and a fresh BrushHighlightFilter is added. An empty color leaves that filter's
        /// default color in place.
        /// </summary>
        private void ConfigurePreparedFilters() 
        {
            Color color = GetFieldValueAsColor(FieldType.HIGHLIGHT_COLOR);
            //判断filter第一个条件是高亮,,这里是清空filter
            if (Filters.Count > 0 && Filters[0] is HighlightFilter) 
            {
                HighlightFilter highlightFilter = (HighlightFilter)Filters[0];
                highlightFilter.HightlightColor = color;
                return;
            }
            while (Filters.Count > 0) 
            {
                RemoveFilter(Filters[0]);
            }
            //这里是增加过滤器..
            BrushHighlightFilter filter = new BrushHighlightFilter(this);
            if (color != Color.Empty) 
            {
                filter.HightlightColor = color;
            }
            AddFilter(filter);
        }
    }
}
