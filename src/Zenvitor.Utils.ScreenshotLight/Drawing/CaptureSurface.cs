/*
 * Implements a screenshot capture surface: the full screenshot is painted dimmed as background,
 * and a movable, resizable canvas rectangle shows the same pixels undimmed, with drawable elements
 * on top. wholeImage holds the editable full-size bitmap, while Image and imageRect hold its crop
 * at canvasRect; SetImage and OnPaint keep these in step, and flattening elements writes into
 * wholeImage. The mouse down, move and up handlers share state flags (isMouseDown, canvasMoving,
 * showZoomer, ManualCorping, drawingElement) and pick, in priority order, resizing by the sizing
 * dots with a magnifier, moving a text element, drawing a new element or dragging the canvas.
 * Changes are reported to the host through SendMessageEvent and recorded for undo through
 * mementos.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// Represents an image with vector graphics on top of the image of a control that can be drawn to.
    /// </summary>
    [Serializable()]
    internal class CaptureSurface : QuickEditableSurface
    {
        /// <summary>
        /// Semi-transparent black laid over the whole client area in OnPaintBackground; OnPaint
        /// later redraws the canvas area undimmed, so only the region outside the canvas stays
        /// darkened.
        /// </summary>
        private static readonly Brush maskBrush = new SolidBrush(Color.FromArgb(168, Color.Black));
        /// <summary>
        /// Red outline for the eight sizing dots; whiteBrush below fills them.
        /// </summary>
        private static readonly Pen dotBorderPen = new Pen(Color.FromArgb(255, 62, 62), 2.0f);
        private static readonly Brush whiteBrush = new SolidBrush(Color.White);

        /// <summary>
        /// Optional overlay filled over the canvas in OnPaint, but only while UseDrawingMask is
        /// true and this brush is not null.
        /// </summary>
        [field: NonSerialized]
        public Brush drawingMaskBrush { get; set; }

        /// <summary>
        /// Full-size working bitmap owned by this surface and disposed with it; Image holds only
        /// the part of it under the canvas.
        /// </summary>
        [field: NonSerialized]
        private Image wholeImage;

        /// <summary>
        /// 完整的截图
        /// </summary>
        public Image WholeImage
        {
            get { return wholeImage; }
            set
            {
                // Assigning re-crops the new bitmap at the current imageRect, so Image and the
                // canvas follow the replaced whole image straight away.
                wholeImage = value;
                SetImage(imageRect);
            }
        }

        [field: NonSerialized]
        private bool useDrawingMask;

        public bool UseDrawingMask
        {
            get { return useDrawingMask; }
            set { useDrawingMask = value; }
        }

        public bool ShowCanvasBorder { get; set; }
        public bool ShowSizingDots { get; set; }
        public bool ShowCanvasSize { get; set; }
        /// <summary>
        /// 是否锁定宽高比
        /// </summary>
        public bool LockRatio { get; set; }

        /// <summary>
        /// Smallest width and height, in pixels, that canvas resizing in UpdateCanvasSize lets the
        /// canvas reach.
        /// </summary>
        private int minSize = 1;
        public int MinSize { get { return this.minSize; } set { this.minSize = value; } }

        /// <summary>
        /// Canvas as it was when a sizing dot was pressed; the locked-ratio resize anchors on its
        /// edges and takes the aspect ratio from it.
        /// </summary>
        [NonSerialized]
        private Rectangle mouseDownCanvas = Rectangle.Empty;

        /// <summary>
        /// Magnifier placement in client coordinates, recomputed by VerifyZoomLocation on each dot
        /// press and mouse move.
        /// </summary>
        [NonSerialized]
        private Rectangle zoomerRect = Rectangle.Empty;
        [NonSerialized]
        private Point currentMousePos = Point.Empty;

        /// <summary>
        /// True only from a press on a sizing dot until the next mouse up.
        /// </summary>
        [NonSerialized]
        private bool showZoomer;
        [NonSerialized]
        private bool canvasMoving;
        /// <summary>
        /// Canvas location at the start of a drag; UpdateCanvasLocation adds the total mouse
        /// movement to it rather than to the current location.
        /// </summary>
        [NonSerialized]
        private Point canvasStartPos = Point.Empty;

        [NonSerialized]
        private Zoomer zoomer = new Zoomer();
        [NonSerialized]
        private SizeIndicator sizeIndicator = new SizeIndicator();

        public override string ImageName
        {
            get { return imgName; }
        }
        [NonSerialized]
        private string imgName = "";
        /// <summary>
        /// Its DashStyle is rewritten on every paint, so this pen is kept per instance instead of
        /// as one of the shared static pens.
        /// </summary>
        [NonSerialized]
        private readonly Pen canvasBorderPen = new Pen(Color.FromArgb(255, 62, 62), 2f);
        
        /// <summary>
        /// OriginalImage stays as the unedited source, wholeImage becomes an editable clone, and
        /// both imageRect and the canvas start out covering the whole image.
        /// </summary>
        public CaptureSurface(Image newImage)
        {
            this.OriginalImage = newImage;
            this.wholeImage = ImageOperator.Clone(OriginalImage as Bitmap);
            this.Image = newImage;
            imgName = FileNameProcessor.GenerateFileName(FileNameRule.Simple);

            SetImageRect(new Rectangle(Point.Empty, newImage.Size));
            SetCanvasRect(imageRect);
            Size = imageRect.Size;

            // The magnifier samples the unedited original, so flattened edits do not show in it.
            zoomer.SourceImage = OriginalImage;

            ShowCanvasBorder = true;
            ShowSizingDots = true;
            ShowCanvasSize = true;
            EnableCanvasMoving = true;
        }

        #region image

        /// <summary>
        /// Crops wholeImage to the given rectangle; when CloneArea returns null nothing changes.
        /// imageRect is set before the canvas so that SetCanvasRect receives the new rectangle.
        /// </summary>
        public void SetImage(Rectangle imageRectangle)
        {
            var rec = ImageOperator.CloneArea(wholeImage, imageRectangle);
            if (rec != null)
            {
                Image = rec;
                SetImageRect(imageRectangle);
                SetCanvasRect(imageRect);
                modified = true;
            }
        }

        /// <summary>
        /// Discards all flattened edits by cloning OriginalImage back into WholeImage; the undo
        /// memento is recorded before the swap.
        /// </summary>
        public void CleanImage()
        {
            var newImage = ImageOperator.Clone(OriginalImage);
            if (newImage != null)
            {
                MakeUndoable(new SurfaceWholeImageChangeMemento(this), false);
                WholeImage = newImage;
                modified = true;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                this.wholeImage.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Raises ImageRectChanged only on a real change, so repeated calls with the same rectangle
        /// send no event.
        /// </summary>
        private void SetImageRect(Rectangle rect)
        {
            bool changed = !imageRect.Equals(rect);
            if (changed)
            {
                imageRect = rect;
                SendMessageEvent(this, SurfaceMessageType.ImageRectChanged, "");
            }
        }

        /// <summary>
        /// Restores a previous crop and shifts all elements by the difference between the current
        /// and the previous image position. Example: imageRect at (50,40) and preImageRect at
        /// (20,10) give an offset of (30,30), so every element moves right and down by 30.
        /// </summary>
        public override void UndoImageChange(Image previous, Point offset, Rectangle preImageRect)
        {
            var newOffset = new Point(imageRect.X - preImageRect.X, imageRect.Y - preImageRect.Y);
            Image = previous;

            SetCanvasRect(preImageRect);
            SetImageRect(preImageRect);

            elements.MoveBy(newOffset.X, newOffset.Y);
            Invalidate();
        }

        /// <summary>
        /// Burns one element into a copy of wholeImage in EXPORT mode, drawing over the full image
        /// bounds, then records undo, swaps the copy in (which re-crops Image) and removes the
        /// element without a separate undo step. Elements that are not in the list or are not
        /// DrawableContainer are ignored, and an exception is logged while leaving the surface as
        /// it was if it occurs before the swap.
        /// </summary>
        public override void FlattenElement(IDrawableContainer element)
        {
            if (!elements.Contains(element))
                return;

            var tb = element as DrawableContainer;
            if (tb == null)
                return;

            try {
                var image = ImageOperator.Clone(wholeImage) as Bitmap;
                if (image == null)
                    return;

                using (Graphics graphics = Graphics.FromImage(image))
                {
                    tb.DrawContent(graphics, image, RenderMode.EXPORT, new Rectangle(0, 0, image.Width, image.Height));
                }

                MakeUndoable(new SurfaceWholeImageChangeMemento(this), false);
                WholeImage = image;
                RemoveElement(tb, false);
            } catch (Exception e) {
                Logger.ErrorFormat("Failed to flatten element, {0}, {1}.", element.GetType().ToString(), e.Message);
            }
        }

        /// <summary>
        /// Same as FlattenElement, but draws and removes a whole list at once, so a single undo
        /// step covers all of them; a null list is ignored.
        /// </summary>
        public override void FlattenElements(DrawableContainerList elements)
        {
            if (elements == null)
                return;

            try
            {
                var image = ImageOperator.Clone(wholeImage) as Bitmap;
                if (image == null)
                    return;

                using (Graphics graphics = Graphics.FromImage(image))
                {
                    elements.Draw(graphics, image, RenderMode.EXPORT, new Rectangle(0, 0, image.Width, image.Height));
                }

                MakeUndoable(new SurfaceWholeImageChangeMemento(this), false);
                WholeImage = image;
                RemoveElements(elements, false);
                
            }
            catch (Exception e)
            {
                Logger.ErrorFormat("Failed to flatten element, {0}.", e.Message);
            }
        }
#endregion

        /// <summary>
        /// Nudges the canvas with the arrow keys, by 1 pixel or by 10 with Shift held; the case
        /// labels include the Shift flag because k can carry it. An arrow key is reported as
        /// handled even when a drawing mode blocks the move, other keys return false, and an empty
        /// canvas returns false. Unlike mouse dragging, this path does not clamp the canvas to the
        /// control.
        /// </summary>
        public bool ProcessCmdKey(Keys k)
        {
            if (!canvasRect.IsEmpty)
            {
                bool shiftIsPressed = ((ModifierKeys & Keys.Shift) == Keys.Shift);
                int delta = (shiftIsPressed) ? 10 : 1;

                Point offset = Point.Empty;
                switch (k)
                {
                    case Keys.Left:
                    case Keys.Left | Keys.Shift:
                        offset = new Point(-delta, 0);
                        break;
                    case Keys.Up:
                    case Keys.Up | Keys.Shift:
                        offset = new Point(0, -delta);
                        break;
                    case Keys.Right:
                    case Keys.Right | Keys.Shift:
                        offset = new Point(delta, 0);
                        break;
                    case Keys.Down:
                    case Keys.Down | Keys.Shift:
                        offset = new Point(0, delta);
                        break;
                    default:
                        return false;
                }

                if (!offset.IsEmpty && DrawingMode == DrawingModes.None)
                {
                    // ImageChanged is sent here; Image itself is re-cropped on the next paint,
                    // because OnPaint notices that canvasRect differs from imageRect.
                    canvasRect.Location = new Point(canvasRect.Left + offset.X, canvasRect.Top + offset.Y);
                    SendMessageEvent(this, SurfaceMessageType.ImageChanged, "");
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// The start position is recorded even for the right button, which then stops; the left
        /// button is handled in priority order: sizing dot, text element under the cursor, new
        /// drawing inside the canvas, and finally canvas drag.
        /// </summary>
        protected override void SurfaceMouseDown(object sender, MouseEventArgs e)
        {
            mouseStartPos = e.Location;

            if (e.Button == MouseButtons.Right)
                return;

            isMouseDown = true;

            if (CheckMouseInDots(mouseStartPos))
            {
                Focus();
                showZoomer = true;
                // Snapshot taken before any resize so the locked-ratio calculation keeps working
                // from the original size during the whole drag.
                mouseDownCanvas = canvasRect;
                VerifyZoomLocation(currentMousePos, true);
                Invalidate();
                return;
            }

            // No adjusting mode, always surface move has to be made undoable
            isSurfaceMoveMadeUndoable = false;

            if (DrawingMode == DrawingModes.None || DrawingMode == DrawingModes.Text)
            {
                // Only AutosizeTextContainer elements are picked here; any other element under the
                // cursor casts to null and falls through.
                mouseDownElement = elements.ClickableElementAt(mouseStartPos.X, mouseStartPos.Y) as AutosizeTextContainer;
                if (mouseDownElement != null)
                {
                    SelectElement(mouseDownElement);
                    mouseDownElement.Status = EditStatus.MOVING;
                    mouseDownElement.Invalidate();
                    elements.OnMouseDown(e);
                    return;
                }
            }
            // In a drawing mode a press inside the canvas never drags the canvas; it either starts
            // a new element or only clears the selection.
            if (DrawingMode != DrawingModes.None && canvasRect.Contains(mouseStartPos))
            {
                if (CanDrawNewElement)
                {
                    BeginDrawNewElement();
                }
                else
                {
                    DeselectAllElements();
                }
                return;
            }

            if (DrawingMode == DrawingModes.None)
            {
                DeselectAllElements();
            }

            // A press outside the canvas that reaches this point only clears the selection without
            // starting a drag.
            if (EnableCanvasMoving && canvasRect.Contains(e.Location))
            {
                canvasStartPos = canvasRect.Location;
                canvasMoving = true;
                SendMessageEvent(this, SurfaceMessageType.CanvasBeginDrag, "");
                return;
            }
        }

        /// <summary>
        /// Resets every drag flag first, then finishes whichever gesture was active, in the order
        /// canvas drag, crop resize, new drawing; each earlier branch returns, so only one of them
        /// completes.
        /// </summary>
        protected override void SurfaceMouseUp(object sender, MouseEventArgs e)
        {
            this.currentMousePos = e.Location;

            elements.Status = EditStatus.IDLE;
            if (mouseDownElement != null)
            {
                mouseDownElement.Status = EditStatus.IDLE;
                mouseDownElement.Invalidate();
                mouseDownElement = null;
                selectedElements.OnMouseUp(e);
            }

            showZoomer = false;
            isMouseDown = false;

            if (canvasMoving)
            {
                canvasMoving = false;
                SendMessageEvent(this, SurfaceMessageType.CanvasEndDrag, "");
                return;
            }
            if (ManualCorping)
            {
                // A finished resize is recorded as a single undo step at mouse up, rather than one
                // step per mouse move.
                MakeUndoable(new SurfaceImageChangeMemento(this, Point.Empty), false);
                ManualCorping = false;
                manualCorpDirection = CorpDirection.None;
                Invalidate();
                return;
            }
            if (drawingElement != null)
            {
                EndDrawNewElement();
                drawingElement = null;
            }
        }

        /// <summary>
        /// The magnifier follows the cursor on every move; while the button is down, crop resizing
        /// takes precedence, then moving a text element, then sizing a new element, then dragging
        /// the canvas.
        /// </summary>
        protected override void SurfaceMouseMove(object sender, MouseEventArgs e)
        {
            this.currentMousePos = e.Location;

            if (showZoomer)
            {
                VerifyZoomLocation(currentMousePos, true);
            }

            if (isMouseDown)
            {
                if (ManualCorping)
                {
                    if (UpdateCanvasSize(currentMousePos, manualCorpDirection))
                    {
                        SendMessageEvent(this, SurfaceMessageType.CanvasChanged, "");
                        Invalidate();
                    }
                    // Returns even when the size did not change, so nothing else runs during a
                    // crop resize.
                    return;
                }

                if (mouseDownElement != null)
                {
                    MouseMoveOnElementWhileDown(currentMousePos);
                    Modified = true;
                    return;
                }
                else if (drawingElement != null && !drawingElement.DrawOnClick)
                {
                    drawingElement.HandleMouseMove(currentMousePos.X, currentMousePos.Y);
                    modified = true;
                }
                if (canvasMoving && UpdateCanvasLocation(currentMousePos))
                {
                    SendMessageEvent(this, SurfaceMessageType.CanvasChanged, "");
                    SendMessageEvent(this, SurfaceMessageType.ImageChanged, "");
                    Invalidate();
                }
                return;
            }
            else
            {
                // Without a button pressed, a text element under the cursor inside the canvas gets
                // the move event for its hover handling; otherwise every text element's hover flag
                // is cleared and the cursor is chosen from the position.
                var clicked = elements.ClickableElementAt(e.X, e.Y) as AutosizeTextContainer;
                if (clicked != null)
                {
                    if (CanvasRectangle.Contains(currentMousePos))
                    {
                        clicked.OnMouseMove(e);
                        return;
                    }
                }
                foreach (var item in elements)
                {
                    var container = item as AutosizeTextContainer;
                    if (container != null)
                    {
                        container.MouseHover = false;
                    }
                }

                SetCursorStyle(currentMousePos, true);
            }
        }

        /// <summary>
        /// Moves the selected elements by the difference since the previous mouse event and then
        /// stores the current position, so each step applies only the new movement. Example: last
        /// position (10,10) and current (13,12) move by (3,2), and (13,12) becomes the next
        /// starting point.
        /// </summary>
        private void MouseMoveOnElementWhileDown(Point currentMousePos)
        {
            if (MoveLock)
            {
                selectedElements.MoveOnSpecialPoint(currentMousePos);
                return;
            }

            //surface move
            int dx = currentMousePos.X - mouseStartPos.X;
            int dy = currentMousePos.Y - mouseStartPos.Y;
            if (mouseDownElement.Selected)
            {
                // Bounds are recorded for undo only once per drag, on the first movement that is
                // not zero; the flag is cleared at mouse down.
                if (!isSurfaceMoveMadeUndoable && (dx != 0 || dy != 0))
                {
                    isSurfaceMoveMadeUndoable = true;
                    selectedElements.MakeBoundsChangeUndoable(false);
                }
                selectedElements.MoveBy(dx, dy);
            }
            mouseStartPos = currentMousePos;
        }

        /// <summary>
        /// A right click inside the canvas sends its position as "x,y" with CloseCaptureQuickMenu;
        /// a right click outside sends ClearCanvasCapture. Left clicks are left to the mouse down
        /// and up handlers.
        /// </summary>
        protected override void SurfaceClick(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Right)
            {
                if (canvasRect.Contains(e.Location))
                {

                    SendMessageEvent(this, SurfaceMessageType.CloseCaptureQuickMenu, e.Location.X.ToString() + "," + e.Location.Y.ToString());
                    Focus();
                    return;
                }
                SendMessageEvent(this, SurfaceMessageType.ClearCanvasCapture, "");
                return;
            }
        }

        /// <summary>
        /// A left double click sends its position as "x,y", with a message type chosen by whether
        /// it falls inside the canvas.
        /// </summary>
        protected override void SurfaceDoubleClick(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                if (canvasRect.Contains(e.Location))
                {

                    SendMessageEvent(this, SurfaceMessageType.DoubleClickOnCanvasCapture, e.Location.X.ToString() + "," + e.Location.Y.ToString());
                    return;
                }
                SendMessageEvent(this, SurfaceMessageType.DoubleClickOutsideCanvasCapture, e.Location.X.ToString() + "," + e.Location.Y.ToString());
            }
        }

        /// <summary>
        /// Paints the canvas area undimmed over the dimmed background, then the overlays: drawing
        /// mask, border, sizing dots, size label and magnifier.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);     

            Graphics graphics = e.Graphics;
            Rectangle rect = e.ClipRectangle;

            // Image is re-cropped lazily here after the canvas moved or resized; during a crop
            // resize this is postponed until ManualCorping is cleared at mouse up.
            if (!ManualCorping && canvasRect != imageRect)
            {
                Image = ImageOperator.CloneArea(wholeImage, canvasRect, wholeImage.PixelFormat);
                SetImageRect(canvasRect);
            }

            // Without filters only the clip region inside the canvas is copied, and elements are
            // drawn clipped to it, with the clip restored afterwards.
            if (!elements.HasIntersectingFilters(rect))
            {
                Rectangle drawRect = rect;
                drawRect.Intersect(CanvasRectangle);
                graphics.DrawImage(wholeImage, drawRect, drawRect, GraphicsUnit.Pixel);
                //draw the elements on <graphics>, limit to <rect> area

                graphics.SetClip(drawRect);
                elements.Draw(graphics, null, RenderMode.EDIT, drawRect);
                graphics.SetClip(rect);
            }
            else
            {
                //有filter
                using (Bitmap bmp = ImageOperator.Clone(wholeImage, wholeImage.PixelFormat))
                {
                    // Filters need real pixels to work on, so elements are drawn onto a full copy
                    // of wholeImage, which is passed as the target bitmap, and the result is
                    // copied to the screen.
                    Rectangle drawRect = rect;
                    drawRect.Intersect(this.imageRect);
                    using (Graphics graph = Graphics.FromImage(bmp))
                    {
                        // During a crop resize only the invalidated region is redrawn; otherwise
                        // the whole canvas is redrawn.
                        if (ManualCorping)
                        {
                            elements.Draw(graph, bmp, RenderMode.EDIT, drawRect);
                            graphics.DrawImage(bmp, drawRect, drawRect, GraphicsUnit.Pixel);
                        }
                        else
                        {
                            elements.Draw(graph, bmp, RenderMode.EDIT, canvasRect);
                            graphics.DrawImage(bmp, canvasRect, canvasRect, GraphicsUnit.Pixel);
                        }

                    }
                }
            }

            if (useDrawingMask && drawingMaskBrush != null)
            {
                graphics.FillRectangle(drawingMaskBrush, CanvasRectangle);
            }
            if (ShowCanvasBorder)
            {
                // The border is dash-dotted while a crop resize is in progress and solid
                // otherwise.
                canvasBorderPen.DashStyle = ManualCorping ? DashStyle.DashDot : DashStyle.Solid;
                graphics.DrawRectangle(this.canvasBorderPen, canvasRect.X, canvasRect.Y, canvasRect.Width, canvasRect.Height);
            }
            if (ShowSizingDots)
            {
                this.DrawDotRects(graphics);
            }
            if (ShowCanvasSize)
            {
                this.DrawCanvasSize(graphics);
            }
            if (showZoomer)
            {
                // The clip is converted to coordinates relative to the cursor before it is passed
                // to the zoomer.
                Rectangle clip = zoomerRect;
                clip.Offset(-currentMousePos.X, -currentMousePos.Y);

                zoomer.Draw(graphics, currentMousePos, clip, string.Format("{0} × {1}", canvasRect.Width, canvasRect.Height), "");
            }
            
        }

        /// <summary>
        /// Places the eight dots centred on the canvas outline: indices 0, 1 and 2 along the top
        /// edge, 3 and 4 at the middle of the left and right edges, and 5, 6 and 7 along the bottom
        /// edge. Corners subtract half the dot side from the edge, and middle dots centre the dot
        /// on the half length.
        /// </summary>
        private void DrawDotRects(Graphics graphic)
        {
            //Fill in the squares
            rectDots[0].X = rectDots[3].X = rectDots[5].X = canvasRect.Left - Surface.DOT_SIDE_LEN / 2;
            rectDots[0].Y = rectDots[1].Y = rectDots[2].Y = canvasRect.Top - Surface.DOT_SIDE_LEN / 2;

            rectDots[2].X = rectDots[4].X = rectDots[7].X = canvasRect.Right - Surface.DOT_SIDE_LEN / 2;
            rectDots[5].Y = rectDots[6].Y = rectDots[7].Y = canvasRect.Bottom - Surface.DOT_SIDE_LEN / 2;

            rectDots[1].X = rectDots[6].X = canvasRect.Left + (canvasRect.Width - Surface.DOT_SIDE_LEN)/2 ;
            rectDots[3].Y = rectDots[4].Y = canvasRect.Top + (canvasRect.Height - Surface.DOT_SIDE_LEN) / 2;

            // The graphics container restores the smoothing mode after the dots are drawn, so
            // later drawing is not antialiased.
            GraphicsContainer container = graphic.BeginContainer();
            try
            {
                graphic.SmoothingMode = SmoothingMode.AntiAlias;
                foreach (Rectangle rect in rectDots)
                {
                    graphic.FillEllipse(whiteBrush, rect);
                    graphic.DrawEllipse(dotBorderPen, rect);
                }
            }
            finally
            {
                graphic.EndContainer(container);
            }
        }

        /// <summary>
        /// Puts the "width × height" label just above the top-left sizing dot; if that would go
        /// above the client area it is drawn inside the canvas below its top edge, and it is
        /// shifted left so it does not pass the client's right edge.
        /// </summary>
        private void DrawCanvasSize(Graphics graphics)
        {
            if (sizeIndicator == null)
                return;

            Point location = new Point(canvasRect.X, canvasRect.Y - Surface.DOT_SIDE_LEN / 2 - 1 - SizeIndicator.HEIGHT);
            if (location.Y < 0)
            {
                location.Y = canvasRect.Y + 1;
            }
            if (location.X + SizeIndicator.WIDTH > ClientRectangle.Right)
            {
                location.X = ClientRectangle.Right - SizeIndicator.WIDTH;
            }
            sizeIndicator.Draw(graphics, location, string.Format("{0} × {1}", canvasRect.Width, canvasRect.Height));
        }

        /// <summary>
        /// Paints the whole original screenshot under the dimming mask; OnPaint paints over the
        /// canvas part without the mask.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            if (OriginalImage != null)
            {
                e.Graphics.DrawImage(OriginalImage, ClientRectangle);
                e.Graphics.FillRectangle(maskBrush, ClientRectangle);
            }
        }

        /// <summary>
        /// Does nothing while an element is already being drawn; otherwise it takes the pending
        /// undrawn element or creates one, hands it over to drawingElement, adds it, selects it and
        /// passes it the press position. The selection border is hidden for every kind of element
        /// except AutosizeTextContainer.
        /// </summary>
        private void BeginDrawNewElement()
        {
            if (drawingElement != null) {
                return;
            }

            DeselectAllElements();
            if (undrawnElement == null)
            {
                CreateUndrawnElement();
            }

            undrawnElement.HideSelectionBorder = !(undrawnElement is AutosizeTextContainer);
            drawingElement = undrawnElement;
            undrawnElement = null;

            if (drawingElement == null)
                return;

            drawingElement.DisableAllGrippers();
            drawingElement.Status = EditStatus.DRAWING;
            drawingElement.PropertyChanged += ElementPropertyChanged;
            drawingElement.HandleMouseDown(mouseStartPos.X, mouseStartPos.Y);
            AddElement(drawingElement, true);
            SelectElement(drawingElement);
        }

        /// <summary>
        /// Decides at mouse up whether the new element is kept: a drag of at most 1 pixel on both
        /// axes removes and disposes it unless it draws on click, and a failed InitContent removes
        /// it.
        /// </summary>
        private void EndDrawNewElement()
        {
            if (Math.Abs(currentMousePos.X - mouseStartPos.X) <= 1 && Math.Abs(currentMousePos.Y - mouseStartPos.Y) <= 1 && !drawingElement.DrawOnClick)
            {
                // Drawn an element with no size => delete it
                elements.Remove(drawingElement);
                drawingElement.Invalidate();
                drawingElement.Dispose();
                return;
            }
            if (!drawingElement.InitContent())
            {
                // Drawn an element with no size => delete it
                elements.Remove(drawingElement);
                drawingElement.Invalidate();
                return;
            }
            // An element smaller than 5 pixels on both axes is enlarged to 25×25.
            if (Math.Abs(drawingElement.Width) < 5 && Math.Abs(drawingElement.Height) < 5)
            {
                // Drawn an element with too small a size => initialize to a start size                
                drawingElement.Width = 25;
                drawingElement.Height = 25;
            }

            drawingElement.HandleMouseUp(currentMousePos.X, currentMousePos.Y);
            drawingElement.Invalidate();
            // Elements that draw on click stay selected after drawing; all others are deselected.
            if (!drawingElement.DrawOnClick)
            {
                DeselectElement(drawingElement);
            }
        }

        /// <summary>
        /// Computes new canvas edges from the mouse position for a resize in the given direction
        /// and returns whether anything changed.
        /// </summary>
        private bool UpdateCanvasSize(Point endPoint, CorpDirection direction)
        {
            int left = canvasRect.X, right = canvasRect.Right;
            int top = canvasRect.Y, bottom = canvasRect.Bottom;

            var downRect = this.mouseDownCanvas;
            // With a locked ratio, the edge opposite the dragged one is anchored to
            // mouseDownCanvas; one delta comes from the mouse, the other from the ratio using
            // integer division, and each is forced to at least MinSize in size, with zero becoming
            // negative MinSize. Example for Right: down canvas at (100,100) sized 200×100 and
            // mouse X at 400 give a horizontal delta of 300 and a vertical one of 150, so the
            // canvas becomes 300×150.
            if (LockRatio && downRect.Width > 0 && downRect.Height > 0)
            {
                switch (direction)
                {
                    case CorpDirection.Left:
                        // For Left the delta is measured from the right edge, so it is negative
                        // when the mouse is left of that edge, and top moves up by the matching
                        // amount.
                        int leftDeltaX = endPoint.X - downRect.Right;
                        if (Math.Abs(leftDeltaX) < MinSize) leftDeltaX = MinSize * (leftDeltaX > 0 ? 1 : -1);

                        int leftDeltaY = leftDeltaX * downRect.Height / downRect.Width;
                        if (Math.Abs(leftDeltaY) < MinSize) leftDeltaY = MinSize * (leftDeltaY > 0 ? 1 : -1);


                        left = downRect.Right + leftDeltaX;
                        top = downRect.Bottom + leftDeltaY;
                        break;
                    case CorpDirection.Right:
                        int rightDeltaX = endPoint.X - downRect.Left;
                        if (Math.Abs(rightDeltaX) < MinSize) rightDeltaX = MinSize * (rightDeltaX > 0 ? 1 : -1);

                        int rightDeltaY = rightDeltaX * downRect.Height / downRect.Width;
                        if (Math.Abs(rightDeltaY) < MinSize) rightDeltaY = MinSize * (rightDeltaY > 0 ? 1 : -1);

                        right = downRect.Left + rightDeltaX;
                        bottom = downRect.Top + rightDeltaY;
                        break;
                    case CorpDirection.LeftUp:
                        int leftUpDeltaY = downRect.Bottom - endPoint.Y;
                        if (Math.Abs(leftUpDeltaY) < MinSize) leftUpDeltaY = MinSize * (leftUpDeltaY > 0 ? 1 : -1);

                        int leftUpDeltaX = leftUpDeltaY * downRect.Width / downRect.Height;
                        if (Math.Abs(leftUpDeltaX) < MinSize) leftUpDeltaX = MinSize * (leftUpDeltaX > 0 ? 1 : -1);


                        left = downRect.Right - leftUpDeltaX;
                        top = downRect.Bottom - leftUpDeltaY;
                        break;
                    // Up behaves like RightUp and Down like RightDown: the left edge and the top
                    // or bottom edge stay anchored, so the canvas grows towards the right.
                    case CorpDirection.Up:
                    case CorpDirection.RightUp:
                        int upDeltaY = downRect.Bottom - endPoint.Y;
                        if (Math.Abs(upDeltaY) < MinSize) upDeltaY = MinSize * (upDeltaY > 0 ? 1 : -1);

                        int upDeltaX = upDeltaY * downRect.Width / downRect.Height;
                        if (Math.Abs(upDeltaX) < MinSize) upDeltaX = MinSize * (upDeltaX > 0 ? 1 : -1);

                        right = downRect.Left + upDeltaX;
                        top = downRect.Bottom - upDeltaY;
                        break;

                    case CorpDirection.LeftDown:
                        int leftDownDeltaY = endPoint.Y - downRect.Top;
                        if (Math.Abs(leftDownDeltaY) < MinSize) leftDownDeltaY = MinSize * (leftDownDeltaY > 0 ? 1 : -1);

                        int leftDownDeltaX = leftDownDeltaY * downRect.Width / downRect.Height;
                        if (Math.Abs(leftDownDeltaX) < MinSize) leftDownDeltaX = MinSize * (leftDownDeltaX > 0 ? 1 : -1);

                        left = downRect.Right - leftDownDeltaX;
                        bottom = downRect.Top + leftDownDeltaY;
                        break;
                    case CorpDirection.Down:
                    case CorpDirection.RightDown:
                        int downDeltaY = endPoint.Y - downRect.Top;
                        if (Math.Abs(downDeltaY) < MinSize) downDeltaY = MinSize * (downDeltaY > 0 ? 1 : -1);

                        int downDeltaX = downDeltaY * downRect.Width / downRect.Height;
                        if (Math.Abs(downDeltaX) < MinSize) downDeltaX = MinSize * (downDeltaX > 0 ? 1 : -1);

                        right = downRect.Left + downDeltaX;
                        bottom = downRect.Top + downDeltaY;
                        break;
                }
            }
            else
            {
                //忽略比例
                switch (direction)
                {
                    case CorpDirection.LeftUp:
                        left = endPoint.X >= right - MinSize ? right - MinSize : endPoint.X;
                        top = endPoint.Y >= bottom - MinSize ? bottom - MinSize : endPoint.Y;
                        break;
                    case CorpDirection.Up:
                        top = endPoint.Y >= bottom - MinSize ? bottom - MinSize : endPoint.Y;
                        break;
                    case CorpDirection.RightUp:
                        right = endPoint.X <= left + MinSize ? left + MinSize : endPoint.X;
                        top = endPoint.Y >= bottom - MinSize ? bottom - MinSize : endPoint.Y;
                        break;
                    case CorpDirection.Left:
                        left = endPoint.X >= right - MinSize ? right - MinSize : endPoint.X;
                        break;
                    case CorpDirection.Right:
                        right = endPoint.X <= left + MinSize ? left + MinSize : endPoint.X;
                        break;
                    case CorpDirection.LeftDown:
                        left = endPoint.X >= right - MinSize ? right - MinSize : endPoint.X;
                        bottom = endPoint.Y <= top + MinSize ? top + MinSize : endPoint.Y;
                        break;
                    case CorpDirection.Down:
                        bottom = endPoint.Y <= top + MinSize ? top + MinSize : endPoint.Y;
                        break;
                    case CorpDirection.RightDown:
                        right = endPoint.X <= left + MinSize ? left + MinSize : endPoint.X;
                        bottom = endPoint.Y <= top + MinSize ? top + MinSize : endPoint.Y;
                        break;
                }
            }

            // Each edge is applied only when it differs from the current one and still leaves
            // minSize against the current opposite edge; right and bottom change Width and Height
            // so that left and top stay where they are.
            bool modified = false;
            if (left != canvasRect.X && left <= canvasRect.Right - minSize)
            {
                canvasRect.X = left;
                modified = true;
            }
            if (right != canvasRect.Right && right >= canvasRect.Left + minSize)
            {
                canvasRect.Width = canvasRect.Width + right - canvasRect.Right;
                modified = true;
            }
            if (top != canvasRect.Y && top <= canvasRect.Bottom - minSize)
            {
                canvasRect.Y = top;
                modified = true;
            }
            if (bottom != canvasRect.Bottom && bottom >= canvasRect.Top + minSize)
            {
                canvasRect.Height = canvasRect.Height + bottom - canvasRect.Bottom;
                modified = true;
            }

            // Only ImageChanged is sent here; the mouse move handler sends CanvasChanged after a
            // true result.
            if (modified) 
            {
                SendMessageEvent(this, SurfaceMessageType.ImageChanged, "");
            }
            return modified;
        }

        /// <summary>
        /// Moves the canvas to its drag-start location plus the total mouse movement, clamped
        /// between 0 and the control's Right and Bottom minus the canvas size. Example: start
        /// location (50,50), press at (100,100) and mouse at (80,130) give (30,80).
        /// </summary>
        private bool UpdateCanvasLocation(Point curPoint)
        {
            if (curPoint == mouseStartPos)
                return false;

            Point location = canvasRect.Location;

            int x = canvasStartPos.X + (curPoint.X - mouseStartPos.X);
            int y = canvasStartPos.Y + (curPoint.Y - mouseStartPos.Y);

            if (x < 0) x = 0;
            if (x + canvasRect.Width > this.Right)
            {
                x = this.Right - canvasRect.Width;
            }

            if (y < 0) y = 0;
            if (y + canvasRect.Height > this.Bottom)
            {
                y = this.Bottom - canvasRect.Height;
            }

            if (x != location.X || y != location.Y)
            {
                canvasRect.X = x;
                canvasRect.Y = y;
                return true;
            }
            return false;
        }

        /// <summary>
        /// 验证放大镜位置是否正确
        /// </summary>
        /// <param name="pos">当前鼠标位置</param>
        private void VerifyZoomLocation(Point pos, bool allowZoomOverCanvas)
        {
            if (!showZoomer)
                return;

            Size zsize = zoomer.Size;
            Point offset = new Point(-0, -0);

            zoomerRect = new Rectangle(pos, zsize);
            zoomerRect.Offset(offset);

            if (!ClientRectangle.Contains(zoomerRect) || (!allowZoomOverCanvas && canvasRect.IntersectsWith(zoomerRect)))
            {
                Point newOffset = Point.Empty;
                var downLeft = new Rectangle(pos.X - (offset.X + zsize.Width), pos.Y - (offset.Y + zsize.Height), zsize.Width, zsize.Height);
                var downRight = new Rectangle(pos.X + (offset.X), pos.Y - (offset.Y + zsize.Height), zsize.Width, zsize.Height);
                var upLeft = new Rectangle(pos.X - (offset.X + zsize.Width), pos.Y + (offset.Y), zsize.Width, zsize.Height);
                var upRight = new Rectangle(pos.X + (offset.X), pos.Y + (offset.Y), zsize.Width, zsize.Height);

                if (ClientRectangle.Contains(upRight) && (allowZoomOverCanvas || !canvasRect.IntersectsWith(upRight)))
                {
                    newOffset = new Point(offset.X, offset.Y);
                }
                else if (ClientRectangle.Contains(upLeft) && (allowZoomOverCanvas || !canvasRect.IntersectsWith(upLeft)))
                {
                    newOffset = new Point(-offset.X - zsize.Width, offset.Y);
                }
                else if (ClientRectangle.Contains(downRight) && (allowZoomOverCanvas || !canvasRect.IntersectsWith(downRight)))
                {

                    newOffset = new Point(offset.X, -offset.Y - zsize.Width);
                }
                else if (ClientRectangle.Contains(downLeft) && (allowZoomOverCanvas || !canvasRect.IntersectsWith(downLeft)))
                {
                    newOffset = new Point(-offset.X - zsize.Width, -offset.Y - zsize.Width);
                }
                if (newOffset == Point.Empty && !allowZoomOverCanvas)
                {
                    VerifyZoomLocation(pos, true);
                    return;
                }
                newOffset.Offset(pos);
                zoomerRect = new Rectangle(newOffset, zsize);

            }
        }
    }
}
