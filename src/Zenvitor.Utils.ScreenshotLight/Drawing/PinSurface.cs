/*
 * Shows an image on a surface and lets the user annotate it, keeping two layers: a buffer bitmap
 * with all committed (flattened) elements drawn into it, and a live element list drawn on top
 * while editing. While Editing is true, left-button mouse events drag text elements or draw new
 * elements. When Editing becomes false, the drawing mode is cleared and every element is flattened
 * into the buffer. Outside editing, the mouse only tracks hover and press over a close button in
 * the top-right corner. Painting can also overlay that button and a centered "Ratio%" label. Each
 * flatten records an undo memento before it swaps the buffer.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Security.Permissions;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// This is the surface used for pin operation.
    /// </summary>
    internal class PinSurface : QuickEditableSurface
    {
        private static readonly Pen closeButtonBackPen = new Pen(Color.FromArgb(51, 255, 242, 157));
        private static readonly Brush closeButtonBackBrush = new SolidBrush(Color.FromArgb(102, 255, 242, 157));
        /// <summary>
        /// Text colour for the label drawn by DrawRatio. This is a shared system brush, so it must
        /// not be disposed here.
        /// </summary>
        private static readonly Brush ratioTextForeBrush = Brushes.White;

        /// <summary>
        /// Bitmap holding the base image with all flattened elements drawn in. OnPaint draws this
        /// instead of Image, and each flatten clones it, draws into the clone and swaps the clone
        /// in. The surface owns it and disposes it in Dispose.
        /// </summary>
        [NonSerialized]
        private Image wholeBufferImage;

        private bool editting;

        [NonSerialized]
        private bool closeVisible;

        [NonSerialized]
        private bool mouseHoverBtnClose;

        [NonSerialized]
        private bool mouseDownBtnClose;

        /// <summary>
        /// The setter keeps the given bitmap as the buffer and assigns the result of
        /// ImageOperator.Clone to Image, so Image is a separate object from the buffer. If the
        /// clone comes back null, Image is left unchanged.
        /// </summary>
        public Image WholeBufferImage
        {
            get
            {
                return this.wholeBufferImage;
            }
            set
            {
                this.wholeBufferImage = value;
                Image displayImage = ImageOperator.Clone(this.wholeBufferImage);
                if (displayImage != null)
                {
                    this.Image = displayImage;
                }
            }
        }

        /// <summary>
        /// Turning editing off sets DrawingMode to None and flattens all elements, so every
        /// annotation still in the list is committed into the buffer. Turning it on has no side
        /// effect beyond the flag.
        /// </summary>
        public bool Editing
        {
            get
            {
                return editting;
            }
            set
            {
                this.editting = value;
                if (!this.editting)
                {
                    this.DrawingMode = DrawingModes.None;
                    this.FlattenAllElements();
                }
            }
        }

        public int Ratio
        {
            get;
            set;
        }

        public bool RatioVisible
        {
            get;
            set;
        }

        /// <summary>
        /// Only an actual change repaints, and only the close button rectangle is invalidated.
        /// MouseHoverBtnClose and MouseDownBtnClose below follow the same pattern.
        /// </summary>
        public bool CloseVisible
        {
            get
            {
                return this.closeVisible;
            }
            set
            {
                if (this.closeVisible != value)
                {
                    this.closeVisible = value;
                    this.Invalidate(this.GetCloseButtonRect());
                }
            }
        }

        /// <summary>
        /// When true, OnPaint uses nearest-neighbour interpolation, so a stretched buffer shows
        /// hard pixel edges instead of blended ones.
        /// </summary>
        public bool UnSmoothDraw
        {
            get;
            set;
        }

        /// <summary>
        /// Drives which close-button image DrawCloseButton picks. Set from mouse move outside
        /// editing and cleared on mouse leave.
        /// </summary>
        private bool MouseHoverBtnClose
        {
            get
            {
                return this.mouseHoverBtnClose;
            }
            set
            {
                if (this.mouseHoverBtnClose != value)
                {
                    this.mouseHoverBtnClose = value;
                    this.Invalidate(this.GetCloseButtonRect());
                }
            }
        }

        /// <summary>
        /// True while a left press outside editing began over the close button. Cleared on any
        /// mouse up. A pressed button takes priority over hover when drawing.
        /// </summary>
        private bool MouseDownBtnClose
        {
            get
            {
                return this.mouseDownBtnClose;
            }
            set
            {
                if (this.mouseDownBtnClose != value)
                {
                    this.mouseDownBtnClose = value;
                    this.Invalidate(this.GetCloseButtonRect());
                }
            }
        }

        /// <summary>
        /// OriginalImage is set before the buffer is cloned from it. Size is read from imageRect
        /// only after Image has been assigned.
        /// </summary>
        public PinSurface(Image newImage)
            : base()
        {
            this.OriginalImage = newImage;
            this.wholeBufferImage = ImageOperator.Clone(this.OriginalImage as Bitmap);
            this.Image = newImage;
            this.Size = imageRect.Size;
        }

        /// <summary>
        /// Every new Image also becomes OriginalImage and the buffer is rebuilt from it, so the
        /// painted buffer follows whatever image was last assigned.
        /// </summary>
        protected override void OnImageChanged()
        {
            base.OnImageChanged();
            this.OriginalImage = this.Image;
            this.wholeBufferImage = ImageOperator.Clone(this.OriginalImage as Bitmap);
        }

        /// <summary>
        /// The buffer bitmap is released only on explicit disposal. The base class handles the
        /// rest.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                this.wholeBufferImage.Dispose();
            }

            base.Dispose(disposing);
        }

        #region undo of flattened items

        /// <summary>
        /// Measures how far the current imageRect sits from the rectangle saved with the undo
        /// state, restores the saved image, then shifts all elements by that distance. Example:
        /// current X 10 and saved X 4 give moveVector.X = 6, so every element moves by +6 on X.
        /// </summary>
        public override void UndoImageChange(Image previous, Point offset, Rectangle preImageRect)
        {
            var moveVector = new Point(this.imageRect.X - preImageRect.X, this.imageRect.Y - preImageRect.Y);
            this.Image = previous;

            // A undo surface move may demand to relocate the item states.
            this.elements.MoveBy(moveVector.X, moveVector.Y);

            this.Invalidate();
        }

        /// <summary>
        /// Only elements already on this surface that are DrawableContainer instances can be
        /// flattened; others return with no change. The element is drawn in Export mode onto a
        /// clone of the buffer covering the whole bitmap, then the clone replaces the buffer.
        /// Failures are logged and swallowed.
        /// </summary>
        public override void FlattenElement(IDrawableContainer element)
        {
            if (!this.elements.Contains(element))
            {
                return;
            }

            var drawableContainer = element as DrawableContainer;
            if (drawableContainer == null)
            {
                return;
            }

            try
            {
                Bitmap newBufferImage = ImageOperator.Clone(this.wholeBufferImage) as Bitmap;
                if (newBufferImage == null)
                {
                    return;
                }

                using (var graphics = Graphics.FromImage(newBufferImage))
                {
                    drawableContainer.DrawContent(graphics, newBufferImage, RenderMode.Export, new Rectangle(0, 0, newBufferImage.Width, newBufferImage.Height));
                }

                // The memento is created while the old buffer is still in place, before
                // WholeBufferImage is replaced below.
                this.MakeUndoable(new SurfaceWholeBufferImageChangeMemento(this), false);

                this.WholeBufferImage = newBufferImage;
                this.RemoveElement(drawableContainer, false);
            }
            catch (Exception ex)
            {
                Logger.ErrorFormat("Failed to flatten element, {0}, {1}.", element.GetType().ToString(), ex.Message);
            }
        }

        /// <summary>
        /// Same steps as FlattenElement, but the whole list is drawn in one call and recorded as
        /// one undo entry. A null list is ignored, and membership of each element is not checked.
        /// </summary>
        public override void FlattenElements(DrawableContainerList elements)
        {
            if (elements == null)
            {
                return;
            }

            try
            {
                Bitmap newBufferImage = ImageOperator.Clone(this.wholeBufferImage) as Bitmap;
                if (newBufferImage == null)
                {
                    return;
                }

                using (var graphics = Graphics.FromImage(newBufferImage))
                {
                    elements.Draw(graphics, newBufferImage, RenderMode.Export, new Rectangle(0, 0, newBufferImage.Width, newBufferImage.Height));
                }

                this.MakeUndoable(new SurfaceWholeBufferImageChangeMemento(this), false);

                this.WholeBufferImage = newBufferImage;
                this.RemoveElements(elements, false);
            }
            catch (Exception ex)
            {
                Logger.ErrorFormat("Failed to flatten element, {0}.", ex.Message);
            }
        }
        #endregion

        /// <summary>
        /// A 30x30 square, DPI-scaled, inset by a scaled 4-pixel gap from the top and right edges.
        /// Example at a scale factor of 1 with Width 400: X = 400 - 4 - 30 = 366, Y = 4.
        /// </summary>
        public Rectangle GetCloseButtonRect()
        {
            int gap = DpiProcessor.GetScaledValue(4, ScaleXY.X);
            var size = DpiProcessor.GetScaledSize(30, 30);
            return new Rectangle(this.Width - gap - size.Width, gap, size.Width, size.Height);
        }

        /// <summary>
        /// Renders Image at imageRect plus all elements onto a bitmap the size of the surface. It
        /// then scales that bitmap into a new bitmap with Image's own pixel size, so a surface
        /// larger than the image gives a downscaled result. The temporary bitmap is disposed, and
        /// the caller receives the new one.
        /// </summary>
        protected override Image GetImage(RenderMode renderMode)
        {
            using (var bmp = ImageOperator.CreateEmptyBitmap(this.Width, this.Height, this.Image.PixelFormat, Color.Empty, this.Image.HorizontalResolution, this.Image.VerticalResolution))
            {
                Image returnImage;
                using (var graphics = Graphics.FromImage(bmp))
                {
                    graphics.DrawImage(this.Image, this.imageRect);

                    this.elements.Draw(graphics, bmp, renderMode, new Rectangle(Point.Empty, bmp.Size));
                }

                returnImage = ImageOperator.CreateEmptyBitmap(Image.Width, Image.Height, Image.PixelFormat, Color.Empty, Image.HorizontalResolution, Image.VerticalResolution);

                using (Graphics graph = Graphics.FromImage(returnImage))
                {
                    graph.DrawImage(bmp, 0, 0, returnImage.Width, returnImage.Height);
                }

                return returnImage;
            }
        }

        #region drawing
        /// <summary>
        /// Resets hover so the close button returns to its normal image once the pointer is outside
        /// the surface.
        /// </summary>
        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            this.MouseHoverBtnClose = false;
        }

        /// <summary>
        /// The image and canvas rectangles always match the client area, so resizing the surface
        /// stretches the buffer drawn in OnPaint.
        /// </summary>
        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            this.imageRect = this.canvasRect = this.ClientRectangle;
        }

        /// <summary>
        /// EventHandler for MouseDown Events. Operations on mouse down depend on the selected drawing mode.
        /// </summary>
        /// <param name="sender">The object where this event handler is attached to</param>
        /// <param name="e">The MouseEventArgs</param>
        protected override void SurfaceMouseDown(object sender, MouseEventArgs e)
        {
            // Only the left button starts anything. Other buttons leave all state untouched.
            if (e.Button != MouseButtons.Left)
            {
                return;
            }

            this.isMouseDown = true;
            // Outside editing, a press only records whether it hit the close button. isMouseDown
            // is already set, which stops mouse move from resetting the cursor.
            if (!Editing)
            {
                this.MouseDownBtnClose = this.GetCloseButtonRect().Contains(e.Location);
                return;
            }
            
            this.mouseStartPos = e.Location;
            // Reset here so the first non-zero drag movement records exactly one undo entry for
            // the selected elements.
            this.isSurfaceMoveMadeUndoable = false;
            // Only text elements (AutosizeTextContainer) can be picked up for dragging here. Any other element
            // under the cursor falls through to the drawing branch.
            this.mouseDownElement = this.elements.ClickableElementAt(this.mouseStartPos.X, this.mouseStartPos.Y) as AutosizeTextContainer;
            if (this.mouseDownElement != null)
            {
                // an element is pressed - clear everything that is selected and select the pressed element instead
                this.SelectElement(this.mouseDownElement);
                this.mouseDownElement.Status = EditStatus.MOVING;
                this.mouseDownElement.Invalidate();
                this.elements.OnMouseDown(e);
            }
            else
            {
                // no element is being pressed - if in drawing mode, start drawing an item of selected drawing mode
                if (this.DrawingMode != DrawingModes.None && this.canvasRect.Contains(this.mouseStartPos))
                {
                    // When a new element cannot be drawn, clicking empty canvas just clears the
                    // selection.
                    if (this.CanDrawNewElement)
                    {
                        this.BeginDrawNewElement();
                    }
                    else
                    {
                        this.DeselectAllElements();
                    }
                }
            }
        }

        /// <summary>
        /// EventHandler for MouseUp Events. Operations on mouse up depend on the selected drawing mode.
        /// </summary>
        /// <param name="sender">The object where this event handler is attached to</param>
        /// <param name="e">The MouseEventArgs</param>
        protected override void SurfaceMouseUp(object sender, MouseEventArgs e)
        {
            // The close button's pressed state is cleared on any button release, in or out of
            // editing.
            this.MouseDownBtnClose = false;
            if (!Editing)
            {
                return;
            }

            // Ends a text-element drag: the pressed element returns to idle and is repainted, and
            // the selection receives the mouse-up.
            this.elements.Status = EditStatus.IDLE;
            if (this.mouseDownElement != null)
            {
                this.mouseDownElement.Status = EditStatus.IDLE;
                this.mouseDownElement.Invalidate();
                this.mouseDownElement = null;
                this.selectedElements.OnMouseUp(e);
            }

            this.isMouseDown = false;

            // A new element still being drawn is finished at the release point, then the reference
            // is dropped.
            if (this.drawingElement != null)
            {
                this.EndDrawNewElement(e.Location);
                this.drawingElement = null;
            }
        }


        /// <summary>
        /// EventHandler for MouseMove events.
        /// </summary>
        /// <param name="sender">The object where this event handler is attached to</param>
        /// <param name="e">The MouseEventArgs</param>
        protected override void SurfaceMouseMove(object sender, MouseEventArgs e)
        {
            // Outside editing, only close-button hover is tracked, and the cursor goes back to
            // default unless a button is held.
            if (!Editing)
            {
                this.MouseHoverBtnClose = this.GetCloseButtonRect().Contains(e.Location);
                if (!this.isMouseDown)
                {
                    this.Cursor = Cursors.Default;
                }
                
                return;
            }

            Point currentMousePos = e.Location;
            if (this.isMouseDown)
            {
                // With the button held, either the pressed text element is dragged, or a new
                // element that is not draw-on-click is resized to follow the pointer.
                if (this.mouseDownElement != null)
                {
                    // an element is being dragged
                    this.MouseMoveOnElementWhileDown(currentMousePos);
                    this.Modified = true;
                }
                else
                {
                    // no element is being dragged
                    if (this.drawingElement != null && !this.drawingElement.DrawOnClick)
                    {
                        // the new element is being resized
                        this.drawingElement.HandleMouseMove(currentMousePos.X, currentMousePos.Y);
                        this.modified = true;
                    }
                }
            }
            else
            {
                // With no button held, a text element under the pointer inside the canvas receives
                // the move and the method returns. This skips the hover reset and cursor update
                // below.
                var autosizeObj = this.elements.ClickableElementAt(e.X, e.Y) as AutosizeTextContainer;
                if (autosizeObj != null)
                {
                    if (this.CanvasRectangle.Contains(currentMousePos))
                    {
                        autosizeObj.OnMouseMove(e);
                        return;
                    }
                }
                
                // Otherwise hover is cleared on every text element, so none stays highlighted
                // after the pointer moves away.
                foreach (var item in this.elements)
                {
                    var textContainer = item as AutosizeTextContainer;
                    if (textContainer != null)
                    {
                        textContainer.MouseHover = false;
                    }
                }

                this.SetCursorStyle(currentMousePos, false);
            }
        }

        /// <summary>
        /// Moves the selection incrementally. The delta is taken from the last handled position,
        /// and mouseStartPos is then advanced. Example: start (100,50), pointer at (104,47) gives
        /// MoveBy(4,-3), and the next delta is measured from (104,47). Nothing moves if the pressed
        /// element is not selected. MoveLock hands the whole move to MoveOnSpecialPoint instead.
        /// </summary>
        private void MouseMoveOnElementWhileDown(Point curMousePos)
        {
            if (this.MoveLock)
            {
                this.selectedElements.MoveOnSpecialPoint(curMousePos);
            }
            else
            {
                int dx = curMousePos.X - this.mouseStartPos.X;
                int dy = curMousePos.Y - this.mouseStartPos.Y;

                if (this.mouseDownElement.Selected)
                {
                    // The bounds of all selected elements are saved once, on the first non-zero
                    // movement of a drag, so the whole drag undoes as one step.
                    if (!this.isSurfaceMoveMadeUndoable && (dx != 0 || dy != 0))
                    {
                        this.isSurfaceMoveMadeUndoable = true;

                        // Start of surface element drag

                        // One undoable for all selected elements
                        this.selectedElements.MakeBoundsChangeUndoable(false);
                    }

                    this.selectedElements.MoveBy(dx, dy);
                }

                this.mouseStartPos = curMousePos;
            }
        }
        #endregion

        /// <summary>
        /// OnPaint Event Handler for the surface used as template for "export" too.
        /// All drawable elements are drawn onto the Surface.
        /// </summary>
        /// <param name="e">PaintEventArgs</param>
        protected override void OnPaint(PaintEventArgs e)
        {
            // Filters overlapping the clip need a bitmap to draw on, so that path draws elements
            // into a clone of the buffer and copies the result to the screen. The other path draws
            // the buffer stretched to the client area, then draws elements straight onto the
            // screen with no bitmap, clipped to the canvas. The close button and ratio overlays
            // are added afterwards, and only outside editing.
            base.OnPaint(e);
            var graphics = e.Graphics;
            var drawingRect = e.ClipRectangle;

            if (this.UnSmoothDraw)
            {
                graphics.InterpolationMode = InterpolationMode.NearestNeighbor;
            }

            if (this.elements.HasIntersectingFilters(drawingRect))
            {
                using (Bitmap bmp = ImageOperator.Clone(this.wholeBufferImage, this.wholeBufferImage.PixelFormat))
                {
                    var drawingRectangle = drawingRect;
                    drawingRectangle.Intersect(this.imageRect);

                    using (Graphics graph = Graphics.FromImage(bmp))
                    {
                        // With ManualCorping, only the clip area inside imageRect is redrawn and
                        // copied. Otherwise the whole canvas rectangle is.
                        if (this.ManualCorping)
                        {
                            this.elements.Draw(graph, bmp, RenderMode.Edit, drawingRectangle);
                            graphics.DrawImage(bmp, drawingRectangle, drawingRectangle, GraphicsUnit.Pixel);
                        }
                        else
                        {
                            this.elements.Draw(graph, bmp, RenderMode.Edit, this.canvasRect);
                            graphics.DrawImage(bmp, this.canvasRect, this.canvasRect, GraphicsUnit.Pixel);
                        }
                    }
                }
            }
            else
            {
                graphics.DrawImage(this.wholeBufferImage, this.ClientRectangle);
                var drawableBounds = drawingRect;
                drawableBounds.Intersect(this.CanvasRectangle);
                // Elements are clipped to the visible part of the canvas, then the clip is
                // restored to the paint rectangle so the overlays below can draw anywhere in it.
                graphics.SetClip(drawableBounds);
                this.elements.Draw(graphics, null, RenderMode.Edit, drawableBounds);
                graphics.SetClip(drawingRect);
            }

            if (!Editing && CloseVisible)
            {
                DrawCloseButton(graphics);
            }

            if (!Editing && RatioVisible)
            {
                DrawRatio(graphics);
            }
        }

        /// <summary>
        /// BeginContainer and EndContainer keep the smoothing change from leaking into later
        /// drawing. Pressed beats hover, and hover beats normal, when picking the image. A missing
        /// image resource draws nothing.
        /// </summary>
        private void DrawCloseButton(Graphics graphics)
        {
            var state = graphics.BeginContainer();

            try
            {
                graphics.SmoothingMode = SmoothingMode.HighQuality;

                Image img = this.MouseDownBtnClose
                    ? ResMgr.Table.PinWindowCloseDown
                    : (this.MouseHoverBtnClose ? ResMgr.Table.PinWindowCloseHover : ResMgr.Table.PinWindowCloseNormal);
                if (img != null)
                {
                    graphics.DrawImage(
                        img,
                        this.GetCloseButtonRect());
                }
            }
            finally
            {
                graphics.EndContainer(state);
            }
        }

        /// <summary>
        /// Centres the label within the part of the control that is on screen, converted to client
        /// coordinates. The width is the measured text plus a scaled 16, with a minimum of 76; the
        /// height is a scaled 35.
        /// </summary>
        private void DrawRatio(Graphics graphics)
        {
            var rect = ScreenProcessor.GetControlInsideScreenBounds(this, false);
            rect.Location = this.PointToClient(rect.Location);
            rect.Intersect(this.ClientRectangle);
            string str = this.Ratio.ToString() + "%";

            var size = graphics
                .MeasureString(
                str,
                Fonts.Font24,
                1000,
                StrFormat.BothCentered).ToSize();
            size.Width += DpiProcessor.GetScaledValue(16, ScaleXY.X);
            size.Height = DpiProcessor.GetScaledValue(35, ScaleXY.Y);
            if (size.Width <= 76)
            {
                size.Width = 76;
            }

            var backRect = new Rectangle(
                rect.Left + ((rect.Width - size.Width) / 2),
                rect.Top + ((rect.Height - size.Height) / 2),
                size.Width,
                size.Height);

            // At exactly 76 wide the background is drawn whole. Wider labels use three slices from
            // source columns 0–12, 12–64 and 64–76, stretching only the middle. Example at a scale
            // factor of 1 with 90-pixel text: width 106 gives a 12-pixel left cap, an 82-pixel
            // middle and a 12-pixel right cap.
            if (backRect.Width == 76)
            {
                graphics.DrawImage(ResMgr.Table.PinRatioBackground, backRect);
            }
            else
            {
                // 快捷绘图
                int extend = DpiProcessor.GetScaledValue(12, ScaleXY.X);
                graphics.DrawImage(ResMgr.Table.PinRatioBackground, new Rectangle(backRect.Left, backRect.Top, extend, size.Height), new Rectangle(0, 0, 12, 35), GraphicsUnit.Pixel);
                graphics.DrawImage(ResMgr.Table.PinRatioBackground, new Rectangle(backRect.Left + extend, backRect.Top, size.Width - extend * 2, size.Height), new Rectangle(12, 0, 52, 35), GraphicsUnit.Pixel);
                graphics.DrawImage(ResMgr.Table.PinRatioBackground, new Rectangle(backRect.Right - extend, backRect.Top, extend, size.Height), new Rectangle(64, 0, 12, 35), GraphicsUnit.Pixel);
            }

            graphics.DrawString(
                str,
                Fonts.Font24,
                ratioTextForeBrush,
                backRect,
                StrFormat.BothCentered);
        }

        /// <summary>
        /// Does nothing while another element is being drawn. The pending undrawn element becomes
        /// the drawing element and the undrawn slot is emptied, so the next drawing builds a fresh
        /// one. The null check is needed because the current mode may produce no element. Text
        /// containers keep their selection border; all other element types hide it.
        /// </summary>
        private void BeginDrawNewElement()
        {
            if (this.drawingElement != null)
            {
                return;
            }

            this.DeselectAllElements();
            if (this.undrawnElement == null)
            {
                this.CreateUndrawnElement();
            }

            this.undrawnElement.HideSelectionBorder = !(this.undrawnElement is AutosizeTextContainer);

            this.drawingElement = this.undrawnElement;
            this.undrawnElement = null;
            if (null == this.drawingElement)
            {
                return;
            }

            this.drawingElement.DisableAllGrippers();
            this.drawingElement.Status = EditStatus.DRAWING;
            this.drawingElement.PropertyChanged += this.ElementPropertyChanged;
            this.drawingElement.HandleMouseDown(this.mouseStartPos.X, this.mouseStartPos.Y);
            this.AddElement(this.drawingElement, true);
            this.SelectElement(this.drawingElement);
        }

        /// <summary>
        /// A release within 1 pixel of the press on an element that is not draw-on-click counts as
        /// a plain click, so the element is removed and disposed. An element whose InitContent
        /// fails is removed.
        /// </summary>
        private void EndDrawNewElement(Point curMousePos)
        {
            if (Math.Abs(curMousePos.X - this.mouseStartPos.X) <= 1 &&
                Math.Abs(curMousePos.Y - this.mouseStartPos.Y) <= 1 &&
                !this.drawingElement.DrawOnClick)
            {
                // Clicked once on the surface, not dragging, e.g. like for the TextContainer
                this.elements.Remove(this.drawingElement);
                this.drawingElement.Invalidate();
                this.drawingElement.Dispose();
            }
            else
            {
                if (!this.drawingElement.InitContent())
                {
                    this.elements.Remove(this.drawingElement);
                    this.drawingElement.Invalidate();
                    return;
                }

                // Drags under 5 pixels in both directions become a 25x25 element. Example: a 3x2
                // drag yields 25x25. Draw-on-click elements stay selected afterwards.
                if (Math.Abs(this.drawingElement.Width) < 5 && Math.Abs(this.drawingElement.Height) < 5)
                {
                    this.drawingElement.Width = 25;
                    this.drawingElement.Height = 25;
                }

                this.drawingElement.HandleMouseUp(curMousePos.X, curMousePos.Y);
                this.drawingElement.Invalidate();
                if (!this.drawingElement.DrawOnClick)
                {
                    this.DeselectElement(this.drawingElement);
                }
            }
        }
    }
}
