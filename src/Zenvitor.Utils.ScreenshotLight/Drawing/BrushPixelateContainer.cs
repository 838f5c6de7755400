using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.Serialization;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// Description of BrushPixelateContainer.
    /// </summary>
    [Serializable]
    internal class BrushPixelateContainer : PathContainer
    {
        public BrushPixelateContainer(Surface parent)
            : base(parent)
        {
            // Pixel size 4 is the default block size and 12 the default brush width, the same
            // width DrawContent falls back to for a non-positive thickness.
            AddField(GetType(), FieldType.PIXEL_SIZE, 4, true);
            AddField(GetType(), FieldType.LINE_THICKNESS, 12, false);
            InitializeThis();
        }

        /// <summary>
        /// Deserialization runs no constructor, so the flags, the filter setup and the field-change
        /// handler are applied again here.
        /// </summary>
        [OnDeserialized]
        private void OnDeserialized(StreamingContext context)
        {
            InitializeThis();
        }

        [NonSerialized]
        private bool drawingFinished = true;
        /// <summary>
        /// Shared by all instances; DrawContent sets its width before every Widen call.
        /// </summary>
        [NonSerialized]
        private static Pen widenPen = new Pen(Color.White);

        /// <summary>
        /// The stroke stays where it was painted: it cannot be moved, copied, rotated or drawn
        /// outside the canvas. Afterwards Filters holds exactly one BrushPixelateFilter.
        /// </summary>
        private void InitializeThis()
        {
            CanMove = false;
            CanDrawOutsideCanvas = false;
            CanCopy = false;
            CanRotate = false;

            Filters.Clear();

            FieldChanged += PixelateContainer_FieldChanged;

            ConfigurePreparedFilters();
        }

        private void PixelateContainer_FieldChanged(object sender, FieldChangedEventArgs e)
        {
            // Only a pixel size change on this container rebuilds the filter; line thickness is
            // read again on every draw.
            if (sender.Equals(this) && e.Field.FieldType == FieldType.PIXEL_SIZE)
            {
                ConfigurePreparedFilters();
            }
        }

        /// <summary>
        /// Draw the content of the container to the target, canvas or thumbnail
        /// </summary>
        /// <param name="graphics">Graphics</param>
        /// <param name="bmp">ImageData</param>
        /// <param name="renderMode">RenderMode</param>
        /// <param name="clipRectangle">Rectangle</param>
        public override void DrawContent(Graphics graphics, Bitmap bmp, RenderMode renderMode, Rectangle clipRectangle)
        {
            if (clipRectangle.Width == 0 || clipRectangle.Height == 0)
            {
                return;
            }

            if (Filters.Count <= 0)
            {
                return;
            }

            // Only the first filter is used, and only if it is a BrushPixelateFilter.
            if (Filters[0] is BrushPixelateFilter)
            {
                var brushFilter = (BrushPixelateFilter)Filters[0];
                // Widen changes the path in place, so it works on a copy and the stored freehand
                // stroke keeps its centre line.
                using (GraphicsPath gp = new GraphicsPath(freehandPath.PathPoints, freehandPath.PathTypes))
                {
                    // Widen the path by the line thickness, this gives the area that is pixelated
                    int lineThickness = GetFieldValueAsInt(FieldType.LINE_THICKNESS);
                    if (lineThickness <= 0)
                    {
                        // Use default
                        lineThickness = 12;
                    }

                    // The width follows the display scale: thickness 12 at a ShowScale of 150
                    // gives an 18 pixel pen.
                    widenPen.Width = lineThickness * ShowScale / 100f;
                    WidenPath(gp, widenPen);

                    brushFilter.ApplyRegion = new Region(gp);

                    Rectangle pathBounds = Rectangle.Round(brushFilter.ApplyRegion.GetBounds(graphics));
                    // Only the area being repainted is filtered; with no overlap the rectangle
                    // becomes empty.
                    pathBounds.Intersect(clipRectangle);
                    brushFilter.Apply(graphics, bmp, pathBounds, renderMode);
                }
            }
        }

        /// <summary>
        /// Draw doesn't need to do anything, the DrawContent is called on the render result
        /// </summary>
        /// <param name="graphics">Graphics</param>
        /// <param name="bmp">ImageData</param>
        /// <param name="rm">RenderMode</param>
        public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm)
        {
        }

        /// <summary>
        /// Returns if the supplied coordinates are "inside" the element
        /// </summary>
        /// <param name="x">int X coordinate</param>
        /// <param name="y">int Y coordinate</param>
        /// <returns>bool true if the coordinates are inside the element</returns>
        public override bool ClickableAt(int x, int y)
        {
            // Reports no hit at any point, whatever area the stroke covers.
            return false;
        }

        /// <summary>
        /// Handle the moueDown, we are drawing a path from this poit on
        /// </summary>
        /// <param name="mouseX">X Coordinate of event</param>
        /// <param name="mouseY">Y Coordinate of event</param>
        /// <returns>bool with true if the event was handled and no further processing should be done</returns>
        public override bool HandleMouseDown(int mouseX, int mouseY)
        {
            drawingFinished = false;
            return base.HandleMouseDown(mouseX, mouseY);
        }

        /// <summary>
        /// Handle the mouse move event of the drawing, if we are not finished yet
        /// </summary>
        /// <param name="mouseX">X Coordinate of event</param>
        /// <param name="mouseY">Y Coordinate of event</param>
        /// <returns>bool with true if the event was handled and no further processing should be done</returns>
        public override bool HandleMouseMove(int mouseX, int mouseY)
        {
            // After mouse up or leaving the canvas, moves are swallowed so the stroke stops
            // growing, even if the mouse re-enters, until the next mouse down.
            if (drawingFinished)
            {
                return true;
            }

            // stop the freehand path when the mouse leaves the canvas
            if (!parent.CanvasRectangle.Contains(mouseX, mouseY))
            {
                drawingFinished = true;
                return true;
            }

            return base.HandleMouseMove(mouseX, mouseY);
        }

        /// <summary>
        /// Handle the mouse up event of the drawing, we can now finish!
        /// </summary>
        /// <param name="mouseX">X Coordinate of event</param>
        /// <param name="mouseY">Y Coordinate of event</param>
        public override void HandleMouseUp(int mouseX, int mouseY)
        {
            drawingFinished = true;
        }

        private void ConfigurePreparedFilters()
        {
            int pixelSize = GetFieldValueAsInt(FieldType.PIXEL_SIZE);
            // An existing brush filter is reused and only its pixel size is updated.
            if (Filters.Count > 0 && Filters[0] is BrushPixelateFilter)
            {
                BrushPixelateFilter brushFilter = (BrushPixelateFilter)Filters[0];
                brushFilter.PixelSize = pixelSize;
                return;
            }

            // Cleanup all existing filters, there can be only one!
            while (Filters.Count > 0)
            {
                RemoveFilter(Filters[0]);
            }

            BrushPixelateFilter blurFilter = new BrushPixelateFilter(this);
            blurFilter.PixelSize = pixelSize;
            AddFilter(blurFilter);
        }
    }
}
