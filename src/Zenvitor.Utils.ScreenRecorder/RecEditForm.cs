/*
 * Shows a topmost layered overlay on which the user draws annotation elements, picked by EditMode,
 * and drags existing ones. Input comes from the global mouse hook, attached on load and detached
 * on closing, rather than from the form's own mouse events. A left press either picks an element
 * or creates one from the current mode. Moves then drag or resize it, and release finalizes it
 * with an undo entry. Elements are rendered into a reusable bitmap clipped to EditRegion and
 * pushed with UpdateLayeredWindow. When RecorderConfig.RecEditQuick is on, live drawing goes to a
 * separate canvas form over a screen capture instead. An element lock forwards all mouse input to
 * one element. Undo and Redo move mementos between two stacks.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenRecorder.BaseForms;
using Zenvitor.Utils.ScreenRecorder.Recording.Edit;
using WindowsMouseHook;
using log4net;

namespace Zenvitor.Utils.ScreenRecorder
{
	public partial class RecEditForm : LayeredForm, IEditElementParent
	{
	    #region private members

        /// <summary>
        /// Logger
        /// </summary>
		private readonly ILog log = LogManager.GetLogger(typeof(RecEditForm));

        /// <summary>
        /// All operation results are saved here
        /// </summary>
	    private ElementsList Elements = new ElementsList();

        /// <summary>
        /// Element which currently created by mouse dragging
        /// </summary>
	    private EditElement drawingElement = null;


        /// <summary>
        /// Element which mouse left down at although the element may not allow to be moved
        /// </summary>
	    private EditElement mouseDownElement = null;

        /// <summary>
        /// Mouse left down's position
        /// </summary>
	    private Point mouseStartPos = Point.Empty;

        /// <summary>
        /// Mouse left down or last mouse move position
        /// </summary>
	    private Point mouseLastPos = Point.Empty;


	    /// <summary>
	    /// Held in screen coordinates, because it is tested against the hook's raw e.X/e.Y. It is
	    /// converted to client space only for clipping.
	    /// </summary>
	    private Rectangle editRegion = Rectangle.Empty;

        /// <summary>
        /// Also held in screen coordinates and compared with raw hook positions; presses inside it
        /// never start drawing.
        /// </summary>
        private Rectangle controlRegion = Rectangle.Empty;

        /// <summary>
        /// Reused across redraws and recreated only when the form size changes.
        /// </summary>
        private Bitmap bufferedBitmap;

        /// <summary>
        /// Created lazily in quick mode; after each drawing it is hidden and its backdrop cleared,
        /// but it is kept for reuse.
        /// </summary>
        RecEditCanvasForm canvasForm = null;


        /// <summary>
        /// Assign through the EditMode property so that OnEditModeChanged runs.
        /// </summary>
        private EditMode editMode = EditMode.None;

        #region Add Remove Elements

        /// <summary>
        /// Each Restore result is pushed onto the opposite stack, so an entry flips between undo
        /// and redo on each use.
        /// </summary>
        Stack<IEditMemto> undoStack = new Stack<IEditMemto>();

        Stack<IEditMemto> redoStack = new Stack<IEditMemto>();

        /// <summary>
        /// While true, MakeUndoable drops every memento, so calls made during a Restore add no
        /// history, and CanUndo and CanRedo report false.
        /// </summary>
        bool isInUndoRedo = false;
        #endregion Add Remove Elements

        #endregion private members

        #region public members
	    /// <summary>
	    /// Starts with an empty handler so raising it needs no null check.
	    /// </summary>
	    public event EventHandler EditModeChanged = delegate { };

        /// <summary>
        /// When false, the down, move and up hook handlers ignore all input.
        /// </summary>
        public bool EnableEditOperation { get; set; }

        public bool ElementLock { get; private set; }

        public EditElement CurrentLockingElement { get; private set; }

        public EditMode EditMode
        {
            get { return editMode; }
            set
            {
                // Only a real change runs OnEditModeChanged, which deselects, redraws and raises
                // the event.
                if (editMode != value)
                {
                    editMode = value;
                    OnEditModeChanged();
                }
            }
        }

	    public Rectangle EditRegion
	    {
	        get { return editRegion; }
	        set
	        {
	            if (editRegion != value)
	            {
	                editRegion = value;
	            }
	        }
	    }

        /// <summary>
        /// Operations in this region will be ignored
        /// </summary>
        public Rectangle ControlRegion
	    {
	        get { return controlRegion; }
	        set { controlRegion = value; }
	    }
	    #endregion public members

		/// <summary>
		/// A manual start position keeps the Bounds set below from being replaced by default form
		/// placement.
		/// </summary>
		public RecEditForm()
		{
			InitializeComponent();

		    this.ShowInTaskbar = false;
            this.TopMost = true;
		    this.Bounds = ScreenProcessor.GetAllScreenBounds();
            this.ElementLock = false;
		    this.DisableUserClose = true;
            this.EnableEditOperation = true;

            this.StartPosition = FormStartPosition.Manual;
		}

        #region ILock
        /// <summary>
        /// Lock the edit. While edit is locked, all element operation will be ignored, and only the the locking element can response to mouse messages.
        /// </summary>
        /// <param name="lockingElement">The element which is locked</param>
        public void SetElementLock(EditElement lockingElement)
	    {
            // While locked, the mouse handlers skip normal drawing and picking and pass
            // client-space positions to this element instead.
            this.CurrentLockingElement = lockingElement;
            this.ElementLock = true;
	    }

        public void CancelElementLock()
	    {
            this.CurrentLockingElement = null;
            this.ElementLock = false;
	    }

        #endregion ILock

        public void UpdateShow()
        {
            InterUpdateShow();
        }

        /// <summary>
        /// Each element gets its own delete memento, so undoing a clear restores the elements one
        /// Undo call at a time, the last one removed first.
        /// </summary>
        public void RemoveAllElements(bool canUndo)
        {
            //Deselect so that their handlers won't display after clear
            foreach (var e in this.Elements)
            {
                e.Selected = false;
                if (canUndo)
                {
                    MakeUndoable(new DeleteElementMemto(this, e));
                }
            }

            this.Elements.Clear();
            UpdateShow();
        }
        #region Load and close events handlers
        /// <summary>
        /// A hook registration failure is only logged; the form still loads, but it will then get
        /// no mouse input.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            
            try
            {
                RegisterGloableMouseEvents();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in RegisterGloableMouseEvents, {0}.", ex.Message);
            }
        }


        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            base.OnFormClosing(e);

            // If a handler cancelled the close, the form stays open, so the hook stays attached.
            if (e.Cancel)
            {
                return;
            }
            
            try
            {
                UnregisterGloableMouseEvents();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in UnregisterGloableMouseEvents, {0}.", ex.Message);
            }
        }

        #endregion Load and close events handlers

        #region Register or unregister gloable mouses events
        private void RegisterGloableMouseEvents()
	    {
	        MouseHook.Monopolize = false;

            MouseHook.GlobalMouseDown += OnGlobalMouseDown;
			MouseHook.GlobalMouseMove += OnGlobalMouseMove;
			MouseHook.GlobalMouseUp += OnGlobalMouseUp;
            MouseHook.GlobalMouseClick += this.OnGloablMouseClick;
			
			// The hook is enabled only after all handlers attach; unregistering does the reverse,
			// disabling it before detaching them.
			MouseHook.Enabled = true;

            log.Info("Gloable mouse events registered.");
	    }

	    private void UnregisterGloableMouseEvents()
	    {
	        MouseHook.Enabled = false;

			MouseHook.GlobalMouseDown -= OnGlobalMouseDown;
			MouseHook.GlobalMouseMove -= OnGlobalMouseMove;
			MouseHook.GlobalMouseUp -= OnGlobalMouseUp;
            MouseHook.GlobalMouseClick -= this.OnGloablMouseClick;
            
			log.Info("Gloable mouse events unregistered.");
		}
        #endregion Register or unregister gloable mouses events

        #region Gloable mouses events handlers
        /// <summary>
        /// Hook positions are in screen coordinates and are converted to client space for elements.
        /// A right press outside EditRegion or inside ControlRegion deselects everything and ends
        /// editing. A left press records the element under the pointer and then either goes to the
        /// locked element or tries to start drawing. When drawing starts, Handled keeps the press
        /// from reaching other windows.
        /// </summary>
        private void OnGlobalMouseDown(object sender, MouseHook.MouseEventArgs e)
        {
            // With EditMode None no tool is active, so presses pass straight through.
            if (!this.Visible || !this.EnableEditOperation || this.EditMode == EditMode.None)
            {
                return;
            }

            //[Note: e.X and e.Y indicate the screen position wheare the mouse left down, e is MouseEventArgs in MouseHook]
            Point ptEditInClient = this.PointToClient(new Point(e.X, e.Y));
            // Both positions restart here, so MoveElement measures its first step from the press
            // point.
            mouseStartPos = mouseLastPos = ptEditInClient;

            if (e.Button == Buttons.Right)
            {
                if (!this.EditRegion.Contains(this.PointToScreen(mouseLastPos)) || this.ControlRegion.Contains(e.X, e.Y)) 
                {
                    DeSelectAllElements();
                    EditMode = EditMode.None;
                }
                return;
            }

            if (e.Button != Buttons.Left)
            {
               return; 
            }
            
            // This is recorded even for elements that cannot move; the move and up handlers decide
            // what to do with it.
            mouseDownElement = Elements.ClickableElementAt(ptEditInClient.X, ptEditInClient.Y);

            if (ElementLock && CurrentLockingElement != null)
            {
                if (!this.ControlRegion.Contains(e.X, e.Y))
                {
                    CurrentLockingElement.OnParentMouseLeftDown(ptEditInClient.X, ptEditInClient.Y);
                }
                return;
            }
            else if (this.EditRegion.Contains(e.X, e.Y))
            {
                if (!this.ControlRegion.Contains(e.X, e.Y) && MouseDownInValidDrawingArea(ptEditInClient))
                {
                    e.Handled = true;   //Once start drawing, stop other forms response to this mouse down
                }
            }
            
        }

        /// <summary>
        /// Returning true claims the press. In normal mode, pressing an existing element claims it
        /// without creating a new one, because the move handler will drag it. Otherwise an element
        /// is made from EditMode, and null means no tool, so the press passes through. A
        /// DrawOnClick element is finished at once with an undo entry. Any other element is added
        /// without one and grown during moves until mouse up.
        /// </summary>
        private bool MouseDownInValidDrawingArea(Point mouseDownPos)
        {
            if (mouseDownElement != null && !RecorderConfig.RecEditQuick)
            {
                return true;
            }
            drawingElement = CreateElement();

            if (drawingElement == null)    //no drawing operation has been selected
            {
                return false;
            }

            // The element is anchored at the press point, and the move handler sizes it relative
            // to mouseStartPos.
            drawingElement.Location = mouseDownPos;
            drawingElement.HandleDrawingMouseDown(mouseDownPos);
            drawingElement.Selected = true;

            if (drawingElement.DrawOnClick)
            {
                AddElement(drawingElement, true);
                drawingElement.Show();
                drawingElement.OnAdded();
                drawingElement = null;
            }
            else
            {
                // No undo entry yet, because FinishDrawingNewElement removes the element and
                // re-adds it with one on release.
                AddElement(drawingElement, false);
                if (RecorderConfig.RecEditQuick)
                {
                    ShowCanvasForm();
                }
            }

            return true;
        }

	    /// <summary>
	    /// A locked element receives every move, and it is also dragged if it was the pressed
	    /// element and can move. Otherwise, normal mode drags the pressed element; failing that, a
	    /// drawing in progress is resized.
	    /// </summary>
	    private void OnGlobalMouseMove(object sender, MouseHook.MouseEventArgs e)
		{
            if (!this.Visible || !this.EnableEditOperation)
            {
                return;
            }

            Point mScreenPos = this.PointToClient(new Point(e.X, e.Y));
		    if (ElementLock && CurrentLockingElement != null)
		    {
		        CurrentLockingElement.OnParentMouseMove(mScreenPos.X, mScreenPos.Y);
                if (mouseDownElement == CurrentLockingElement && mouseDownElement.CanMove)
                {
                    MoveElement(mouseDownElement, mScreenPos);
                }
                return;
            }
            else if (mouseDownElement != null && mouseDownElement.CanMove && !RecorderConfig.RecEditQuick)
		    {
		        MoveElement(mouseDownElement, mScreenPos);
                UpdateDrawingShow(mouseDownElement);
                return;
            }
			else if (drawingElement != null)
			{
				// The size can be negative when dragging up or left; for example, a start of
				// (100,100) and a current point of (60,130) give Size(-40,30).
				drawingElement.Size = new Size(mScreenPos.X - mouseStartPos.X, mScreenPos.Y - mouseStartPos.Y);
				drawingElement.HandleDrawingMouseMove(mScreenPos);  //For circle, can't resize successfully only depend on element.Size
                UpdateDrawingShow(drawingElement);
            }
		}

        /// <summary>
        /// Normal mode redraws the whole overlay. Quick mode only repaints the canvas form, so the
        /// overlay itself is not redrawn until UpdateShow at the end of mouse up.
        /// </summary>
        private void UpdateDrawingShow(EditElement drawingElement)
        {
            if (!RecorderConfig.RecEditQuick)
            {
                UpdateShow();
                return;
            }

            if (canvasForm != null)
            {
                canvasForm.DrawingElement = drawingElement;
                canvasForm.Invalidate();
            }
        }
        /// <summary>
        /// Redraws all elements, or all but exceptElement, into the buffer cleared to transparent
        /// and clipped to EditRegion, then pushes it to the layered window. The except path draws a
        /// copy of the list, so Elements is left unchanged.
        /// </summary>
        private void InterUpdateShow(EditElement exceptElement = null)
        {
            if (bufferedBitmap == null)
            {
                bufferedBitmap = new Bitmap(this.Width, this.Height);
            }
            else if (bufferedBitmap.Width != this.Width || bufferedBitmap.Height != this.Height)
            {
                bufferedBitmap.Dispose();
                bufferedBitmap = new Bitmap(this.Width, this.Height);
            }

            // The method returns without drawing unless the buffer is a canonical alpha format;
            // the Format32bppArgb that new Bitmap(width, height) creates passes both checks.
            if (!Image.IsCanonicalPixelFormat(bufferedBitmap.PixelFormat))
            {
                return;
            }
            if (!Image.IsAlphaPixelFormat(bufferedBitmap.PixelFormat))
            {
                return;
            }

            using (Graphics g = Graphics.FromImage(bufferedBitmap))
            {
                g.Clear(Color.Transparent);
                // EditRegion is in screen space, while the bitmap matches the form's client area,
                // so the clip must be converted first.
                Rectangle clientEditRegion = ScreenProcessor.AllScreenToClient(EditRegion);
                g.SetClip(clientEditRegion);

                if (exceptElement == null)
                {
                    Elements.Draw(g);
                }
                else
                {
                    var els = new ElementsList();
                    els.AddRange(Elements);
                    els.Remove(exceptElement);
                    els.Draw(g);
                }
                UpdateLayeredWindow(bufferedBitmap);
            }
        }

        
        /// <summary>
        /// 根据编辑模式，创建相应的图像元素
        /// </summary>
        /// <returns></returns>
        private EditElement CreateElement()
        {
            // EditMode.None, or any mode not listed, yields null, which callers treat as no
            // drawing tool selected.
            EditElement result = null;

            switch (editMode)
            {
                case EditMode.Line:
                    result = new LineElement();
                    break;
                case EditMode.Rectangle:
                    result = new RectangleElement();
                    break;
                case EditMode.Text:
                    result = new TextElement();
                    break;
                case EditMode.Brush:
                    result = new BrushElement();
                    break;
                case EditMode.Highlighter:
                    result = new HighlighterElement();
                    break;
                case EditMode.Ellipse:
                    result = new EllipseElement();
                    break;
                case EditMode.Arrow:
                    result = new ArrowElement();
                    break;
            }

            if (result != null)
            {
                // Gives the new element this form as its IEditElementParent.
                result.Parent = this;
            }

            return result;
        }

        private void DeSelectAllElements()
        {
            Elements.DeSelect();
        }

        #region Add and remove elements

        public void AddElement(EditElement element, bool canUndo)
        {
            Elements.Add(element);

            if (canUndo)
            {
                MakeUndoable(new AddElementMemto(this, element));
            }

            UpdateShow();
        }

	    public void RemoveElement(EditElement element, bool canUndo)
	    {
	        RemoveElement(element, canUndo, true);
	    }

	    /// <summary>
	    /// FinishDrawingNewElement passes updateShow false, because the AddElement that may follow,
	    /// and OnGlobalMouseUp, both redraw.
	    /// </summary>
	    private void RemoveElement(EditElement element, bool canUndo, bool updateShow)
		{
			Elements.Remove(element);

            if (canUndo)
            {
                MakeUndoable(new DeleteElementMemto(this, element));
            }

		    if (updateShow)
		    {
                UpdateShow();
		    }
	    }
        #endregion Add and remove elements

        


        #region Move elements

        /// <summary>
        /// Moves by the change since the last processed position, then stores the current one. For
        /// example, a press at (50,50) then moves to (55,48) and (60,48) give MoveBy(5,-2) and then
        /// MoveBy(5,0).
        /// </summary>
        private void MoveElement(EditElement element, Point mouseMovePos)
        {
            if (element == null)
            {
                return;
            }

            int movedDistanceX = (mouseMovePos.X - mouseLastPos.X);
            int movedDistanceY = (mouseMovePos.Y - mouseLastPos.Y);

            mouseLastPos = mouseMovePos;


            element.MoveBy(movedDistanceX, movedDistanceY);
            
        }

        #endregion Move elements

		/// <summary>
		/// On a left release this clears the pressed element, finalizes any drawing, and passes the
		/// release to the locked element (in client coordinates) or to all elements (in screen
		/// coordinates). It redraws after any button.
		/// </summary>
		private void OnGlobalMouseUp(object sender, MouseHook.MouseEventArgs e)
		{
            if (!this.Visible || !this.EnableEditOperation)
            {
                return;
            }

            Point ptPosInEdit = this.PointToClient(new Point(e.X, e.Y));
			if (e.Button == Buttons.Left)
			{
				mouseDownElement = null;
				if (drawingElement != null)
				{
					// This has to run while drawingElement is still set, since it re-adds that
					// element with an undo entry.
					FinishDrawingNewElement();
					drawingElement.HandleDrawingMouseUp(ptPosInEdit);
					drawingElement = null;
                    HideCanvasForm();
				}

			    if (ElementLock && CurrentLockingElement != null)
			    {
			        CurrentLockingElement.OnParentMouseLeftUp(ptPosInEdit.X, ptPosInEdit.Y);
			    }
			    else
			    {
			        Elements.OnMouseLeftUp(e.X, e.Y);
			    }
			}

            UpdateShow();
		}


        /// <summary>
        /// Replaces the element that was added without undo by an undoable add. This happens only
        /// if the element has width or height; a click with no drag (0×0) leaves it removed, while
        /// a flat horizontal line (height 0) is kept.
        /// </summary>
        private void FinishDrawingNewElement()
        {
            RemoveElement(drawingElement, false, false);
            if (drawingElement.Width != 0 || drawingElement.Height != 0)
            {
                drawingElement.Selected = false;
                AddElement(drawingElement, true);
            }   
        }
        #endregion Gloable mouses events handlers

        #region Gloable mouses events handlers

        private void OnGloablMouseClick(object sender, MouseHook.MouseEventArgs e)
        {
            if (!this.Visible)
            {
                return;
            }
        }
        #endregion Gloable mouses events handlers

        #region Draw and Undraw


        /// <summary>
        /// Each call re-captures the screen under EditRegion, so the backdrop shows the screen as
        /// it was when this drawing started. Show(this) makes the overlay the canvas form's owner.
        /// </summary>
        private void ShowCanvasForm()
        {
            if (this.canvasForm == null)
            {
                this.canvasForm = new RecEditCanvasForm();
            }

            Rectangle clientRegion = ScreenProcessor.AllScreenToClient(EditRegion);

            this.canvasForm.Bounds = EditRegion;
            this.canvasForm.BackImage = ScreenCaptor.CaptureRectangle(EditRegion);
            this.canvasForm.Offset = clientRegion.Location;

            if (!this.canvasForm.Visible)
            {
                this.canvasForm.Show(this);
            }
        }

        private void HideCanvasForm()
        {
            if (this.canvasForm != null)
            {
                this.canvasForm.Visible = false;
                this.canvasForm.BackImage = null;
            }
        }

        #endregion Draw and Undraw



        /// <summary>
        /// Trigger when edit mode changed
        /// </summary>
        private void OnEditModeChanged()
        {
            // Turning tools off hides any visible canvas form, and every mode change deselects all
            // elements and redraws when there are any.
            if (this.EditMode == EditMode.None && this.canvasForm != null && this.canvasForm.Visible)
            {
                this.canvasForm.Visible = false;
            }

            if (Elements.Count > 0)
            {
                DeSelectAllElements();
                UpdateShow();
            }

            this.EditModeChanged(this, EventArgs.Empty);
        }

	    #region Undo and Redo

	    /// <summary>
	    /// False while an Undo or Redo is running, so the two cannot nest.
	    /// </summary>
	    public bool CanUndo
	    {
	        get { return undoStack.Count > 0 && !isInUndoRedo; }
	    }

	    public bool CanRedo
	    {
	        get { return redoStack.Count > 0 && !isInUndoRedo; }
	    }

	    /// <summary>
	    /// This method is for call from other objects
	    /// </summary>
	    /// <param name="memto"></param>
	    public void MakeUndoable(IEditMemto memto)
	    {
	        if (isInUndoRedo || memto == null)
	        {
	            return;
	        }

	        // A new action drops redo history. For example: add A, add B, undo (B moves to redo),
	        // then add C clears redo, so B can no longer be redone.
	        redoStack.Clear();
	        undoStack.Push(memto);
	    }

	    public void ClearUndoRedoState()
	    {
	        // Pumps messages until any running Undo or Redo finishes, then holds the flag during
	        // the clear so that no MakeUndoable call lands in between.
	        while (isInUndoRedo)
	        {
	            //wait 
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();
	        }
            isInUndoRedo = true;
	        undoStack.Clear();
	        redoStack.Clear();
	        isInUndoRedo = false;
	    }

	    public void Undo()
	    {
            if (!CanUndo)
            {
                return;
            }

            isInUndoRedo = true;
            try
            {
                var oldMemto = undoStack.Pop();
                // Restore applies the memento and returns the memento that reverses it, which is
                // stored for Redo. If it throws, the popped entry is lost, but the flag below is
                // still reset.
                redoStack.Push(oldMemto.Restore());
            }
            catch
            {
            }
            isInUndoRedo = false;
	    }

	    public void Redo()
	    {
            if (!CanRedo)
            {
                return;
            }

            isInUndoRedo = true;
            try
            {
                var oldMemto = redoStack.Pop();
                // This mirrors Undo: the returned memento goes back onto the undo stack.
                undoStack.Push(oldMemto.Restore());
            }
            catch
            {
            }

            isInUndoRedo = false;
	    }
	    #endregion

        /// <summary>
        /// Explicit implementation that gives elements the form's client-to-screen conversion.
        /// </summary>
        Point IEditElementParent.PointToScreen(Point pt)
	    {
	        return PointToScreen(pt);
	    }
	}
}
