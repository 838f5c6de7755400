using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    /// <summary>
    /// Base for every annotation shape drawn on the RecEditForm: its bounds in the form's client
    /// coordinates (Width and Height may be negative while it is dragged up or left), and style
    /// fields that can be changed with undo.
    /// </summary>
    public abstract class EditElement : FieldsAggregater, INotifyPropertyChanged
    {
        private bool selected;
        private int left;
        private int top;
        private int width;
        private int height;

        public IEditElementParent Parent { get; set; }

        /// <summary>
        /// The element is complete on the click that creates it (no drag).
        /// </summary>
        public bool DrawOnClick { get; protected set; }

        public bool CanMove { get; protected set; }

        public bool Selected
        {
            get { return selected; }
            set
            {
                if (selected != value)
                {
                    selected = value;
                    OnSelectedChanged();
                }
            }
        }

        public int Left
        {
            get { return left; }
            set { Location = new Point(value, top); }
        }

        public int Top
        {
            get { return top; }
            set { Location = new Point(left, value); }
        }

        public int Width
        {
            get { return width; }
            set { Size = new Size(value, height); }
        }

        public int Height
        {
            get { return height; }
            set { Size = new Size(width, value); }
        }

        public int Right
        {
            get { return left + width; }
        }

        public int Bottom
        {
            get { return top + height; }
        }

        public Point Location
        {
            get { return new Point(left, top); }
            set
            {
                if (value.X != left || value.Y != top)
                {
                    left = value.X;
                    top = value.Y;
                    OnLocationChanged();
                }
            }
        }

        public Size Size
        {
            get { return new Size(width, height); }
            set
            {
                if (value.Width != width || value.Height != height)
                {
                    width = value.Width;
                    height = value.Height;
                    OnSizeChanged();
                }
            }
        }

        public Rectangle Bounds
        {
            get { return new Rectangle(left, top, width, height); }
        }

        /// <summary>
        /// The bounds with a negative size turned round: Left 100 with Width -30 gives X 70 and
        /// Width 30.
        /// </summary>
        public Rectangle DrawingBounds
        {
            get { return GuiRectangle.GetGuiRectangle(left, top, width, height); }
        }

        public event PropertyChangedEventHandler PropertyChanged = delegate { };

        public abstract void Draw(Graphics graphics);

        /// <summary>
        /// A press on a clickable element drags it instead of drawing; shapes that can be picked
        /// say where. Others (freehand strokes) never take the press.
        /// </summary>
        public virtual bool ClickableAt(int x, int y)
        {
            return false;
        }

        /// <summary>
        /// Called once the element is shown after the click that created it.
        /// </summary>
        public virtual void Show()
        {
        }

        /// <summary>
        /// Called after a click-drawn element has been added to the parent.
        /// </summary>
        public virtual void OnAdded()
        {
        }

        public virtual void HandleDrawingMouseDown(Point pt)
        {
        }

        public virtual void HandleDrawingMouseMove(Point pt)
        {
        }

        public virtual void HandleDrawingMouseUp(Point pt)
        {
        }

        public virtual void OnParentMouseLeftDown(int x, int y)
        {
        }

        public virtual void OnParentMouseLeftUp(int x, int y)
        {
        }

        public virtual void OnParentMouseMove(int x, int y)
        {
        }

        public virtual void MoveBy(int dx, int dy)
        {
            Location = new Point(left + dx, top + dy);
        }

        /// <summary>
        /// Sets a field's value; with canUndo the old value goes on the parent's undo stack. Names
        /// that are not fields of this element are ignored.
        /// </summary>
        public void SetFieldValue(string fieldName, object fieldValue, bool canUndo)
        {
            if (HasField(fieldName))
            {
                if (canUndo && Parent != null)
                {
                    Parent.MakeUndoable(new FieldChangedMemto(this, fieldName, GetFieldValue(fieldName)));
                }
                SetFieldValue(fieldName, fieldValue);
            }
        }

        protected virtual void OnLocationChanged()
        {
            PropertyChanged(this, new PropertyChangedEventArgs("Location"));
        }

        protected virtual void OnSizeChanged()
        {
            PropertyChanged(this, new PropertyChangedEventArgs("Size"));
        }

        protected void DrawSelectionBorder(Graphics graphics, Rectangle rect)
        {
            using (Pen pen = new Pen(Color.Gray))
            {
                pen.DashStyle = DashStyle.Dot;
                graphics.DrawRectangle(pen, rect);
            }
        }

        /// <summary>
        /// Only a selected element follows EditConfig, so a changed colour or width applies to the
        /// current selection, with undo.
        /// </summary>
        private void OnSelectedChanged()
        {
            if (selected)
            {
                EditConfig.RegisterPropertyChangedHanler(OnEditConfigChanged);
            }
            else
            {
                EditConfig.UnregisterPropertyChangedHanler(OnEditConfigChanged);
            }
            PropertyChanged(this, new PropertyChangedEventArgs("Selected"));
        }

        private void OnEditConfigChanged(EditConfigEventArgs e)
        {
            SetFieldValue(e.Name, e.Value, true);
        }
    }
}
