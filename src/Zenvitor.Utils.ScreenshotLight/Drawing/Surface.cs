using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// The control an image is shown and drawn on: it holds the image, the elements drawn over it,
    /// the canvas (the part that is exported), the tool in use and the undo steps.
    /// </summary>
    internal abstract class Surface : Control, ISurface
    {
        public static readonly int DOT_SIDE_LEN = DpiProcessor.GetScaledValue(8, ScaleXY.X);

        protected DrawableContainerList elements;
        protected DrawableContainerList selectedElements;
        /// <summary>The element being drawn by the mouse right now.</summary>
        protected DrawableContainer drawingElement;
        /// <summary>The next element of the current tool, made ahead so its fields can be set.</summary>
        protected DrawableContainer undrawnElement;
        /// <summary>The element pressed to be moved.</summary>
        protected DrawableContainer mouseDownElement;
        protected Rectangle imageRect = Rectangle.Empty;
        protected Rectangle canvasRect = Rectangle.Empty;
        /// <summary>The eight sizing dots of the canvas: 0-2 top, 3 left, 4 right, 5-7 bottom.</summary>
        protected Rectangle[] rectDots = new Rectangle[8];
        protected Point mouseStartPos = Point.Empty;
        protected bool isMouseDown;
        protected bool isSurfaceMoveMadeUndoable;
        protected bool modified;
        protected DrawingModes drawingMode = DrawingModes.None;
        protected CorpDirection manualCorpDirection = CorpDirection.None;

        private Image image;
        private readonly Stack<IMemento> undoStack = new Stack<IMemento>();

        public event SurfaceDrawingModeEventHandler DrawingModeChanged;
        public event SurfaceMessageEventHandler SurfaceMessage;

        protected Surface()
        {
            elements = new DrawableContainerList(this);
            selectedElements = new DrawableContainerList(this);
            for (int i = 0; i < rectDots.Length; i++)
            {
                rectDots[i] = new Rectangle(0, 0, DOT_SIDE_LEN, DOT_SIDE_LEN);
            }
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint | ControlStyles.ResizeRedraw | ControlStyles.Selectable, true);
            ShowScale = 100f;
            CanDrawNewElement = true;
            CanvasBackgroundColor = Color.Transparent;

            MouseDown += SurfaceMouseDown;
            MouseUp += SurfaceMouseUp;
            MouseMove += SurfaceMouseMove;
            MouseClick += SurfaceClick;
            MouseDoubleClick += SurfaceDoubleClick;
        }

        #region image and canvas

        /// <summary>The image shown on the canvas. Setting it keeps the image rectangle's place and
        /// takes the new image's size.</summary>
        public Image Image
        {
            get { return image; }
            set
            {
                image = value;
                if (value != null)
                {
                    imageRect.Size = value.Size;
                }
                OnImageChanged();
                Invalidate();
            }
        }

        public Image OriginalImage { get; set; }

        public virtual string ImageName
        {
            get { return ""; }
        }

        public Rectangle ImageRectangle
        {
            get { return imageRect; }
        }

        public Rectangle CanvasRectangle
        {
            get { return canvasRect; }
        }

        public Color CanvasBackgroundColor { get; set; }

        public Brush CanvasBackgroundBrush
        {
            get { return new SolidBrush(CanvasBackgroundColor); }
        }

        /// <summary>The zoom in percent; element lines are drawn at this scale.</summary>
        public float ShowScale { get; set; }

        public bool Modified
        {
            get { return modified; }
            set { modified = value; }
        }

        /// <summary>True while a sizing dot of the canvas is dragged.</summary>
        public bool ManualCorping { get; set; }

        /// <summary>True while an element moves a special point of its own (a bezier handle).</summary>
        public bool MoveLock { get; set; }

        /// <summary>True while text is typed, so the keys are not tool shortcuts.</summary>
        public bool KeysLocked { get; set; }

        public bool EnableCanvasMoving { get; set; }

        public bool CanDrawNewElement { get; set; }

        public bool HasSelectedElements
        {
            get { return selectedElements.Count > 0; }
        }

        public DrawableContainer UndrawnElement
        {
            get { return undrawnElement; }
        }

        public void SetCanvasRect(Rectangle rect)
        {
            canvasRect = rect;
            Invalidate();
        }

        protected virtual void OnImageChanged()
        {
        }

        /// <summary>Puts an earlier image back (undo of a crop).</summary>
        public virtual void UndoImageChange(Image previous, Point offset, Rectangle preImageRect)
        {
            Image = previous;
            imageRect = preImageRect;
            elements.MoveBy(offset.X, offset.Y);
            Invalidate();
        }

        #endregion

        #region drawing mode

        public DrawingModes DrawingMode
        {
            get { return drawingMode; }
            set
            {
                drawingMode = value;
                CreateUndrawnElement();
                DrawingModeChanged?.Invoke(this, new SurfaceDrawingModeEventArgs { DrawingMode = value });
            }
        }

        protected virtual void CreateUndrawnElement()
        {
            if (undrawnElement != null)
            {
                undrawnElement.Dispose();
            }
            undrawnElement = CreateNewElementByDrawingMode(DrawingMode);
        }

        /// <summary>The element each toolbar tool draws; null for no tool.</summary>
        protected virtual DrawableContainer CreateNewElementByDrawingMode(DrawingModes mode)
        {
            switch (mode)
            {
                case DrawingModes.Rectangle:
                    return new RectangleContainer(this);
                case DrawingModes.Ellipse:
                    return new EllipseContainer(this);
                case DrawingModes.Arrow:
                    return new ArrowContainer(this);
                case DrawingModes.Line:
                    return new BezierContainer(this);
                case DrawingModes.CurveArrow:
                    BezierContainer curveArrow = new BezierContainer(this);
                    curveArrow.SetFieldValue(FieldType.HEADEND_STYLE, HeadEndStyle.ARROW_END);
                    return curveArrow;
                case DrawingModes.Brush:
                    return new FreehandContainer(this);
                case DrawingModes.Text:
                case DrawingModes.Steganography:
                    return CreateTextElement();
                case DrawingModes.Highlight:
                    return new HighlightContainer(this);
                case DrawingModes.Freelight:
                    return new BrushHighlightContainer(this);
                case DrawingModes.SmoothBlur:
                    return new ObfuscateContainer(this);
                case DrawingModes.QuickBlur:
                    return new BrushObfuscateContainer(this);
                case DrawingModes.SmoothMosaic:
                    return new PixelateContainer(this);
                case DrawingModes.QuickMosaic:
                    return new BrushPixelateContainer(this);
                case DrawingModes.SmoothEraser:
                    return new RectEraserContainer(this);
                case DrawingModes.QuickEraser:
                    return new FreeEraserContainer(this);
                default:
                    return null;
            }
        }

        /// <summary>The text element edits in a WPF window, so it is only loaded when used.</summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private DrawableContainer CreateTextElement()
        {
            return new AutosizeTextContainer(this);
        }

        protected virtual Cursor GetDrawingCursor(DrawingModes mode)
        {
            switch (mode)
            {
                case DrawingModes.Text:
                case DrawingModes.Steganography:
                    return CustomCursors.Text ?? Cursors.IBeam;
                case DrawingModes.Brush:
                    return CustomCursors.Pen ?? Cursors.Cross;
                case DrawingModes.Highlight:
                case DrawingModes.Freelight:
                    return CustomCursors.HighlighterPen ?? Cursors.Cross;
                case DrawingModes.SmoothEraser:
                case DrawingModes.QuickEraser:
                    return CustomCursors.Eraser ?? Cursors.Cross;
                default:
                    return CustomCursors.Cross ?? Cursors.Cross;
            }
        }

        /// <summary>
        /// The cursor for the point: a sizing cursor on a canvas dot (when checked), the tool's
        /// cursor on the canvas while drawing, the move cursor on a movable canvas.
        /// </summary>
        public void SetCursorStyle(Point pt, bool checkDots)
        {
            if (checkDots)
            {
                int dot = Array.FindIndex(rectDots, r => r.Contains(pt));
                if (dot >= 0)
                {
                    Cursor = dot == 0 || dot == 7 ? Cursors.SizeNWSE : dot == 2 || dot == 5 ? Cursors.SizeNESW : dot == 1 || dot == 6 ? Cursors.SizeNS : Cursors.SizeWE;
                    return;
                }
            }
            if (canvasRect.Contains(pt))
            {
                if (DrawingMode != DrawingModes.None)
                {
                    Cursor = GetDrawingCursor(DrawingMode);
                    return;
                }
                if (EnableCanvasMoving)
                {
                    Cursor = CustomCursors.SizeAll ?? Cursors.SizeAll;
                    return;
                }
            }
            Cursor = Cursors.Default;
        }

        /// <summary>A press on a canvas sizing dot starts resizing in that dot's direction.</summary>
        public bool CheckMouseInDots(Point pt)
        {
            CorpDirection[] directions = {
                CorpDirection.LeftUp, CorpDirection.Up, CorpDirection.RightUp, CorpDirection.Left,
                CorpDirection.Right, CorpDirection.LeftDown, CorpDirection.Down, CorpDirection.RightDown };
            int dot = Array.FindIndex(rectDots, r => r.Contains(pt));
            if (dot < 0 || canvasRect.IsEmpty)
            {
                return false;
            }
            manualCorpDirection = directions[dot];
            ManualCorping = true;
            return true;
        }

        #endregion

        #region elements

        public void AddElement(IDrawableContainer element, bool makeUndoable)
        {
            elements.Add(element);
            DrawableContainer dc = element as DrawableContainer;
            if (dc != null)
            {
                dc.Parent = this;
            }
            if (makeUndoable)
            {
                MakeUndoable(new AddElementMemento(this, element), false);
            }
            modified = true;
            element.Invalidate();
        }

        public void RemoveElement(IDrawableContainer element, bool makeUndoable)
        {
            DeselectElement(element);
            elements.Remove(element);
            element.PropertyChanged -= ElementPropertyChanged;
            if (makeUndoable)
            {
                MakeUndoable(new DeleteElementMemento(this, element), false);
            }
            modified = true;
            element.Invalidate();
        }

        public void RemoveElements(DrawableContainerList list, bool makeUndoable)
        {
            foreach (IDrawableContainer element in list.ToArray())
            {
                RemoveElement(element, makeUndoable);
            }
        }

        public void SelectElement(IDrawableContainer element)
        {
            if (!selectedElements.Contains(element))
            {
                selectedElements.Add(element);
                element.Selected = true;
            }
        }

        public void DeselectElement(IDrawableContainer element)
        {
            if (selectedElements.Remove(element))
            {
                element.Selected = false;
            }
        }

        public void DeselectAllElements()
        {
            foreach (IDrawableContainer element in selectedElements.ToArray())
            {
                DeselectElement(element);
            }
        }

        protected void ElementPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            Invalidate();
        }

        /// <summary>Merges one element into the image (the capture and pin surfaces do it).</summary>
        public virtual void FlattenElement(IDrawableContainer element)
        {
        }

        public virtual void FlattenElements(DrawableContainerList list)
        {
        }

        public void FlattenAllElements()
        {
            if (elements.Count > 0)
            {
                FlattenElements(elements);
            }
        }

        #endregion

        #region undo

        public void MakeUndoable(IMemento memento, bool allowMerge)
        {
            if (allowMerge && undoStack.Count > 0 && undoStack.Peek().Merge(memento))
            {
                return;
            }
            undoStack.Push(memento);
        }

        public bool CanUndo
        {
            get { return undoStack.Count > 0; }
        }

        /// <summary>Takes back the last step.</summary>
        public void Undo()
        {
            if (undoStack.Count > 0)
            {
                IMemento memento = undoStack.Pop();
                memento.Restore();
                memento.Dispose();
                modified = true;
                Invalidate();
            }
        }

        #endregion

        #region messages and export

        public void SendMessageEvent(object sender, SurfaceMessageType type, string message)
        {
            SurfaceMessage?.Invoke(sender, new SurfaceMessageEventArgs { MessageType = type, Message = message });
        }

        protected virtual void OnExporting()
        {
        }

        /// <summary>
        /// The image with the elements drawn over it. They are drawn on a bitmap laid out like the
        /// surface, so filters read the pixels under them, and the image's part is cut out.
        /// </summary>
        protected virtual Image GetImage(RenderMode renderMode)
        {
            Size size = new Size(Math.Max(imageRect.Right, ClientSize.Width), Math.Max(imageRect.Bottom, ClientSize.Height));
            using (Bitmap bmp = ImageOperator.CreateEmptyBitmap(size.Width, size.Height, PixelFormat.Format32bppArgb, Color.Empty, Image.HorizontalResolution, Image.VerticalResolution))
            {
                using (Graphics graphics = Graphics.FromImage(bmp))
                {
                    graphics.DrawImage(Image, imageRect);
                    elements.Draw(graphics, bmp, renderMode, imageRect);
                }
                return ImageOperator.CloneArea(bmp, imageRect, PixelFormat.Format32bppArgb);
            }
        }

        public Image GetImageForExport()
        {
            OnExporting();
            return GetImage(RenderMode.EXPORT);
        }

        #endregion

        #region mouse

        protected virtual void SurfaceMouseDown(object sender, MouseEventArgs e)
        {
        }

        protected virtual void SurfaceMouseUp(object sender, MouseEventArgs e)
        {
        }

        protected virtual void SurfaceMouseMove(object sender, MouseEventArgs e)
        {
        }

        protected virtual void SurfaceClick(object sender, MouseEventArgs e)
        {
        }

        protected virtual void SurfaceDoubleClick(object sender, MouseEventArgs e)
        {
        }

        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                foreach (IDrawableContainer element in elements.ToArray())
                {
                    element.Dispose();
                }
                elements.Clear();
                undrawnElement?.Dispose();
                while (undoStack.Count > 0)
                {
                    undoStack.Pop().Dispose();
                }
            }
            base.Dispose(disposing);
        }
    }
}
