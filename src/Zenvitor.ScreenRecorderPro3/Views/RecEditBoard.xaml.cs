/*
 * Provides a drawing surface where mouse input creates, resizes and commits annotation elements,
 * with an undo/redo history. A left press creates an element for the current EditMode and adds it
 * without history. Mouse moves resize it from the press point, and the release re-adds it with an
 * undo memento if it has any size. While an element holds the lock, presses, moves and releases go
 * to that element instead. The hosting RecEditWindow, found when the control loads, supplies the
 * Shift state, the enable flag, the tool and the region through the event handlers it calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using Zenvitor.ScreenRecorderPro3.Recording.Edit;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for RecEditBoard.xaml
    /// </summary>
    public partial class RecEditBoard : UserControl, IEditElementParent
    {
        #region parameters
        /// <summary>
        /// Stays null until OnLoaded finds a RecEditWindow as host. While null, the mouse handlers
        /// skip the EnableEditOperation check.
        /// </summary>
        private RecEditWindow parentWindow;
        private ILog log = LogManager.GetLogger(typeof(RecEditBoard));
        #region IEditElementParent
        public event EventHandler EditModeChanged = delegate { };
        public bool ShiftIsDown
        {
            get
            {
                // False until a RecEditWindow host is known, so Shift constraints only apply
                // inside that window.
                return parentWindow != null && parentWindow.ShiftIsDown;
            }
        }

        private EditMode editMode = EditMode.None;
        public EditMode EditMode
        {
            get
            {
                return editMode;
            }
            set
            {
                // A tool change always clears the current selection.
                if (editMode != value)
                {
                    editMode = value;
                    elements.DeSelect();
                }
            }
        }

        private Rect editRegion = Rect.Empty;
        public Rect EditRegion
        {
            get
            {
                return editRegion;
            }
            set
            {
                editRegion = value;
            }
        }

        /// <summary>
        /// Presses inside this region never start a new element and never reach a locked element.
        /// </summary>
        public Rect ControlRegion
        {
            get;
            set;
        }

        /// <summary>
        /// Explicit interface member that forwards to the control's own Visual.PointToScreen.
        /// </summary>
        Point IEditElementParent.PointToScreen(Point pt)
        {
            return this.PointToScreen(pt);
        }
        #endregion

        /// <summary>
        /// Holds the elements in the order they were added; the canvas holds their visuals
        /// alongside.
        /// </summary>
        ElementsList elements = new ElementsList();
        /// <summary>
        /// Press point in drawingCanvas coordinates; new shapes take their size as the offset from
        /// it.
        /// </summary>
        private Point mouseStartPos;
        /// <summary>
        /// Last position used by MoveElement to compute per-move deltas.
        /// </summary>
        private Point mouseLastPos;
        /// <summary>
        /// Element being dragged out between press and release; null at all other times.
        /// </summary>
        private EditElement drawingElement;
        private EditElement mouseDownElement;
        #endregion

        public RecEditBoard()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Mouse handlers are attached only here, so a board made with the parameterless
        /// constructor does not react to the mouse.
        /// </summary>
        public RecEditBoard(bool isWhiteBoard, Rect editRect,
            EditMode editMode = EditMode.None)
            : this()
        {
            if (isWhiteBoard)
            {
                drawingCanvas.Background = Brushes.White;
            }

            // Goes through the property setter, which deselects elements when the mode differs
            // from None.
            EditMode = editMode;
            EditRegion = editRect;

            Loaded += OnLoaded;
            MouseLeftButtonDown += OnDrawingMouseLeftButtonDown;
            MouseRightButtonDown += OnDrawingMouseRightButtonDown;
            MouseMove += OnDrawingMouseMove;
            MouseLeftButtonUp += OnDrawingMouseLeftButtonUp;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // GetWindow finds the window that hosts this control; when that window is not a
                // RecEditWindow, parentWindow stays null.
                Window window = Window.GetWindow(this);
                parentWindow = window as RecEditWindow;
            }
            catch { }
        }

        /// <summary>
        /// Takes the tool from a RecEditWindow sender; any other sender resets the mode to None,
        /// which also clears the selection.
        /// </summary>
        public void EditModeChangeEvent(object sender, EventArgs e)
        {
            if (sender is RecEditWindow)
            {
                this.EditMode = (sender as RecEditWindow).EditMode;
            }
            else
            {
                this.EditMode = ScreenRecorderPro3.Recording.Edit.EditMode.None;
            }
        }

        /// <summary>
        /// Takes the region from a RecEditWindow sender; any other sender resets it to Rect.Empty.
        /// </summary>
        public void UpdateRegionEvent(object sender, EventArgs e)
        {
            if (sender is RecEditWindow)
            {
                this.EditRegion = (sender as RecEditWindow).EditRegion;
            }
            else
            {
                this.EditRegion = Rect.Empty;
            }
        }

        #region Drawing operation
        /// <summary>
        /// Right click undoes the last step whether or not editing is enabled or a tool is
        /// selected.
        /// </summary>
        private void OnDrawingMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            Undo();
            return;
        }

        private void OnDrawingMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (parentWindow != null)
            {
                if (!parentWindow.EnableEditOperation || EditMode == EditMode.None)
                    return;
            }

            // Capture keeps move and release events coming to this control when the pointer leaves
            // it; the release handler frees it.
            CaptureMouse();
            mouseStartPos = mouseLastPos = e.GetPosition(drawingCanvas);
            // A locked element takes every press, but presses inside ControlRegion are swallowed
            // without starting a new shape.
            if (ElementLock && CurrentLockingElement != null)
            {
                if (!this.ControlRegion.Contains(mouseStartPos))
                {
                    CurrentLockingElement.OnParentMouseLeftDown(mouseStartPos.X, mouseStartPos.Y);
                }
                return;
            }

            mouseDownElement = null;
            
            if (mouseDownElement == null && !this.ControlRegion.Contains(mouseStartPos))
            {
                // Returns null for None or any mode without an element type, in which case the
                // press does nothing further.
                drawingElement = CreateElement();
                if (drawingElement != null)
                {
                    // The element is anchored at the press point; later moves change only its
                    // signed Width and Height.
                    drawingElement.Left = mouseStartPos.X;
                    drawingElement.Top = mouseStartPos.Y;
                    drawingElement.HandleDrawingMouseDown(new Point(mouseStartPos.X, mouseStartPos.Y));
                    drawingElement.Selected = true;
                    // Click-only elements are committed with undo right away. Drag elements are
                    // added without undo and re-added with undo on mouse up.
                    if (drawingElement.DrawOnClick)
                    {
                        AddElement(drawingElement, true);
                        drawingElement.Show();
                        drawingElement.OnAdded();
                        drawingElement = null;
                    }
                    else
                    {
                        AddElement(drawingElement, false);
                        drawingElement.Draw();
                    }
                }
            }
        }

        /// <summary>
        /// Mouse moves arrive whether or not a button is held, so without a lock or a shape being
        /// drawn this does nothing.
        /// </summary>
        private void OnDrawingMouseMove(object sender, MouseEventArgs e)
        {
            if (parentWindow != null)
            {
                if (!parentWindow.EnableEditOperation)
                    return;
            }

            Point p = e.GetPosition(drawingCanvas);

            if (ElementLock && CurrentLockingElement != null)
            {
                // The locked element sees every move, including those over ControlRegion.
                CurrentLockingElement.OnParentMouseMove(p.X, p.Y);
            }

            if (mouseDownElement != null && mouseDownElement.CanMove)
            {
                MoveElement(mouseDownElement, p);
                mouseDownElement.Draw();
                return;
            }
            else if (drawingElement != null)
            {
                // Width and Height are signed offsets from the press point, so dragging left or up
                // gives negative sizes.
                drawingElement.Width = p.X - mouseStartPos.X;
                if (ShiftIsDown)
                {
                    // With Shift held, rectangles and ellipses become squares and circles. Height
                    // takes |Width| with the sign of the vertical drag.
                    if (drawingElement is RectangleElement || drawingElement is EllipseElement)
                    {
                        // A downward drag gives a positive Height. For example, a Width of -60
                        // with an upward drag gives a Height of -60, an up-left square.
                        bool revert = p.Y > mouseStartPos.Y;
                        drawingElement.Height = Math.Abs(drawingElement.Width)
                            * (revert ? 1 : -1);
                    }
                    else if (drawingElement is LineElement || drawingElement is ArrowElement)
                    {
                        // Lines and arrows snap within 22.5 degrees of an axis. A drag of (100,
                        // 30) has a ratio of 0.3, below tan 22.5° ≈ 0.414, and becomes horizontal.
                        // A drag of (30, 100) becomes vertical. A drag of (100, 80) becomes a 45°
                        // diagonal with |Height| = 100.
                        double deltaX = Math.Abs(p.X - mouseStartPos.X);
                        double deltaY = Math.Abs(p.Y - mouseStartPos.Y);
                        if (deltaX > 0 && deltaY / deltaX < Math.Tan(22.5.ToRad()))
                        {
                            drawingElement.Width = p.X - mouseStartPos.X;
                            drawingElement.Height = 0;
                        }
                        else if (deltaY > 0 && deltaX / deltaY < Math.Tan(22.5.ToRad()))
                        {
                            drawingElement.Width = 0;
                            drawingElement.Height = p.Y - mouseStartPos.Y;
                        }
                        else
                        {
                            bool revert = p.Y > mouseStartPos.Y;
                            drawingElement.Height = Math.Abs(drawingElement.Width)
                                * (revert ? 1 : -1);
                        }
                    }
                    else
                    {
                        drawingElement.Height = p.Y - mouseStartPos.Y;
                    }
                }
                else
                {
                    drawingElement.Height = p.Y - mouseStartPos.Y;
                }

                // Path elements also receive the Shift state, so they can apply their own
                // constraint.
                if (drawingElement is PathElement)
                {
                    (drawingElement as PathElement).HandleDrawingMouseMove(p, ShiftIsDown);
                }
                else
                {
                    drawingElement.HandleDrawingMouseMove(p);
                }
                drawingElement.Draw();
            }
        }

        private void OnDrawingMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if (parentWindow != null)
            {
                if (!parentWindow.EnableEditOperation)
                    return;
            }

            ReleaseMouseCapture();
            Point p = e.GetPosition(drawingCanvas);

            mouseDownElement = null;
           

            if (drawingElement != null)
            {
                // Removes the temporary entry added on press without history. It is re-added with
                // an undo memento only if it has a size, so a plain click without a drag leaves
                // nothing on the board.
                RemoveElement(drawingElement, false);
                if (drawingElement.Width != 0 || drawingElement.Height != 0)
                {
                    drawingElement.Selected = false;
                    AddElement(drawingElement, true);
                }
                // Called even when the element was dropped, so the element always sees the end of
                // its own drag.
                drawingElement.HandleDrawingMouseUp(p);
                drawingElement = null;
            }

            // The lock check comes after any shape being drawn is committed, so that shape is
            // saved before the locked element takes the release.
            if (ElementLock && CurrentLockingElement != null)
            {
                CurrentLockingElement.OnParentMouseLeftUp(p.X, p.Y);
                return;
            }
            
            // Without a lock, the element list handles the release at this point.
            elements.OnMouseLeftUp(p.X, p.Y);
        }
        #endregion

        #region elements operation
        #region add / remove / move elements
        private EditElement CreateElement()
        {
            EditElement element = null;
            switch (editMode)
            {
                case EditMode.Line:
                    element = new LineElement();
                    break;
                case EditMode.Rectangle:
                    element = new RectangleElement();
                    break;
                case EditMode.Text:
                    element = new TexxtElement();
                    break;
                case EditMode.Brush:
                    element = new BrushElement();
                    break;
                case EditMode.Highlighter:
                    element = new HighlighterElement();
                    break;
                case EditMode.Ellipse:
                    element = new EllipseElement();
                    break;
                case EditMode.Arrow:
                    element = new ArrowElement();
                    break;
                case EditMode.Index:
                    element = new IndexElement();
                    break;
                default:
                    break;
            }

            if (element != null)
            {
                // The element gets this board as its parent, which gives it access to the board's
                // members such as ShiftIsDown and ControlRegion.
                element.Parent = this;
            }

            return element;
        }

        /// <summary>
        /// Moves by the change since the last position and then updates it, so the moves add up.
        /// From a last position of (10, 10) to (15, 8), the call is MoveBy(5, -2).
        /// </summary>
        private void MoveElement(EditElement element, Point mouseMovePos)
        {
            if (element != null)
            {
                double left = mouseMovePos.X - mouseLastPos.X;
                double top = mouseMovePos.Y - mouseLastPos.Y;
                mouseLastPos = mouseMovePos;

                element.MoveBy(left, top);
            }
        }

        /// <summary>
        /// The element goes into the list and its visual onto the canvas together. With canUndo, an
        /// AddElementMemto is recorded, which also clears the redo history.
        /// </summary>
        public void AddElement(EditElement element, bool canUndo)
        {
            if (element != null)
            {
                elements.Add(element);
                this.drawingCanvas.AddVisual(element.Visual);

                if (canUndo)
                {
                    MakeUndoable(new AddElementMemto(this, element));
                }
            }
        }

        /// <summary>
        /// Mirrors AddElement; with canUndo the recorded DeleteElementMemto can put the element
        /// back.
        /// </summary>
        public void RemoveElement(EditElement element, bool canUndo)
        {
            if (element != null)
            {
                this.drawingCanvas.DeleteVisual(element.Visual);
                elements.Remove(element);

                if (canUndo)
                {
                    MakeUndoable(new DeleteElementMemto(this, element));
                }
            }
        }

        /// <summary>
        /// Each element gets its own delete memento, so restoring them takes one Undo per element,
        /// most recent first.
        /// </summary>
        public void RemoveAllElements(bool canUndo)
        {
            foreach (var item in elements)
            {
                item.Selected = false;
                this.drawingCanvas.DeleteVisual(item.Visual);

                if (canUndo)
                {
                    MakeUndoable(new DeleteElementMemto(this, item));
                }
            }
            elements.Clear();
            drawingCanvas.InvalidateVisual();
            if (!canUndo)
            {
                // Index numbering is reset only when the removal cannot be undone, so restored
                // index elements keep their numbers.
                IndexElement.ResetIndex();
            }
        }
        #endregion
        #endregion

        #region element lock
        public bool ElementLock
        {
            get;
            private set;
        }

        public EditElement CurrentLockingElement
        {
            get;
            private set;
        }

        /// <summary>
        /// While set, every press outside ControlRegion, every move and every release is sent to
        /// lockingElement.
        /// </summary>
        public void SetElementLock(EditElement lockingElement)
        {
            CurrentLockingElement = lockingElement;
            ElementLock = true;
        }

        public void CancelElementLock()
        {
            CurrentLockingElement = null;
            ElementLock = false;
        }
        #endregion

        #region Undo/Redo
        private Stack<IEditMemto> undoStack = new Stack<IEditMemto>();
        /// <summary>
        /// Each memento's Restore returns its inverse, which is pushed onto the opposite stack.
        /// Undo and redo therefore alternate without any knowledge of the element types.
        /// </summary>
        private Stack<IEditMemto> redoStack = new Stack<IEditMemto>();
        /// <summary>
        /// Set while a memento is restoring, so that the Add/Remove calls it makes are not recorded
        /// again by MakeUndoable.
        /// </summary>
        private bool isInUndoRedo = false;

        /// <summary>
        /// False while a memento is restoring, so an Undo triggered from inside Restore is ignored.
        /// </summary>
        public bool CanUndo
        {
            get
            {
                return undoStack.Count > 0 && !isInUndoRedo;
            }
        }

        public bool CanRedo
        {
            get
            {
                return redoStack.Count > 0 && !isInUndoRedo;
            }
        }

        /// <summary>
        /// Any new action clears the redo history, because redo steps no longer apply once the
        /// board has changed in a different way.
        /// </summary>
        public void MakeUndoable(IEditMemto memto)
        {
            if (isInUndoRedo || memto == null)
                return;
            redoStack.Clear();
            undoStack.Push(memto);
        }

        /// <summary>
        /// Waits for a running restore to finish, then empties both stacks with the flag set, which
        /// stops anything from being recorded in the meantime.
        /// </summary>
        public void ClearUndoRedoState()
        {
            while (isInUndoRedo)
            {
                System.Threading.Thread.Sleep(50);
            }
            isInUndoRedo = true;
            undoStack.Clear();
            redoStack.Clear();
            isInUndoRedo = false;
        }

        public void Undo()
        {
            if (!CanUndo)
                return;

            isInUndoRedo = true;
            try
            {
                // If Restore throws, the exception is swallowed, the popped memento is not pushed
                // to either stack, and the flag is still reset below.
                IEditMemto memto = undoStack.Pop();
                redoStack.Push(memto.Restore());
            }
            catch { }
            isInUndoRedo = false;
        }

        public void Redo()
        {
            if (!CanRedo)
                return;

            isInUndoRedo = true;
            try
            {
                // Redo is the mirror of Undo: the inverse returned by Restore goes back onto the
                // undo stack.
                IEditMemto memto = redoStack.Pop();
                undoStack.Push(memto.Restore());
            }
            catch { }
            isInUndoRedo = false;
        }
        #endregion
    }
}
