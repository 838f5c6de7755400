using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// Base of every element drawn on a surface: its bounds, fields, filters, grippers and the
    /// mouse steps of drawing it. Left/Top are where the drag began; Width/Height may be negative
    /// while drawing towards the top or left, GuiRectangle makes them positive for drawing.
    /// </summary>
    [Serializable]
    internal abstract class DrawableContainer : AbstractFieldHolder, IDrawableContainer
    {
        /// <summary>Last used value of each field, so a new element starts with it.</summary>
        private static readonly EditorConfig editorConfig = new EditorConfig();

        [NonSerialized]
        protected Surface parent;
        [NonSerialized]
        protected Gripper[] grippers;
        protected Rectangle boundsBeforeResize = Rectangle.Empty;

        private int left, top, width, height;
        private bool selected;
        [NonSerialized]
        private EditStatus status = EditStatus.IDLE;
        private readonly List<IFilter> filters = new List<IFilter>();

        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        protected DrawableContainer()
        {
            CanRotate = CanCopy = CanMove = CanDrawOutsideCanvas = true;
            EnableGrippers = true;
            InitGrippers();
            FieldChanged += (sender, e) =>
            {
                editorConfig.UpdateLastFieldValue(e.Field);
                Invalidate();
            };
        }

        protected DrawableContainer(Surface parent) : this()
        {
            this.parent = parent;
        }

        public Surface Parent
        {
            get { return parent; }
            set { parent = value; }
        }

        #region bounds

        public int Left { get { return left; } set { if (left != value) { left = value; DoLayout(); } } }
        public int Top { get { return top; } set { if (top != value) { top = value; DoLayout(); } } }
        public int Width { get { return width; } set { if (width != value) { width = value; DoLayout(); } } }
        public int Height { get { return height; } set { if (height != value) { height = value; DoLayout(); } } }

        public Point Location
        {
            get { return new Point(left, top); }
            set { Left = value.X; Top = value.Y; }
        }

        public Size Size
        {
            get { return new Size(width, height); }
            set { Width = value.Width; Height = value.Height; }
        }

        /// <summary>The element's area with a positive size.</summary>
        public Rectangle Bounds
        {
            get { return GuiRectangle.GetGuiRectangle(Left, Top, Width, Height); }
        }

        /// <summary>The area that changes when the element is drawn: the bounds, widened by the
        /// line and the grippers.</summary>
        public virtual Rectangle DrawingBounds
        {
            get
            {
                Rectangle rect = Bounds;
                int inflate = Gripper.SIDE_LENGTH;
                if (HasField(FieldType.LINE_THICKNESS))
                {
                    inflate += GetFieldValueAsInt(FieldType.LINE_THICKNESS) * 2;
                }
                rect.Inflate(inflate, inflate);
                return rect;
            }
        }

        public float ShowScale
        {
            get { return parent != null ? parent.ShowScale : 100f; }
        }

        protected static int Round(float value)
        {
            return (int)Math.Round(value);
        }

        /// <summary>Sets the bounds (rounded) in one step.</summary>
        public virtual void ApplyBounds(RectangleF newBounds)
        {
            Invalidate();
            left = Round(newBounds.Left);
            top = Round(newBounds.Top);
            width = Round(newBounds.Width);
            height = Round(newBounds.Height);
            DoLayout();
            Invalidate();
        }

        public virtual void MoveBy(int dx, int dy)
        {
            if (dx == 0 && dy == 0)
            {
                return;
            }
            Invalidate();
            left += dx;
            top += dy;
            DoLayout();
            OnLocateChanged();
            Invalidate();
        }

        /// <summary>Moves a special point (e.g. a bezier handle) instead of the element;
        /// false when the element has none under way.</summary>
        public virtual bool MoveOnSpecialPoint(Point pt)
        {
            return false;
        }

        public virtual void OnLocateChanged()
        {
        }

        /// <summary>Places the grippers on the corners and the middles of the sides.</summary>
        protected void DoLayout()
        {
            if (grippers == null)
            {
                return;
            }
            Rectangle r = Bounds;
            int[] xs = { r.Left, r.Left + r.Width / 2, r.Right };
            int[] ys = { r.Top, r.Top + r.Height / 2, r.Bottom };
            // 0 1 2 along the top, 3 and 4 left and right, 5 6 7 along the bottom.
            int[,] pos = { { 0, 0 }, { 1, 0 }, { 2, 0 }, { 0, 1 }, { 2, 1 }, { 0, 2 }, { 1, 2 }, { 2, 2 } };
            for (int i = 0; i < grippers.Length; i++)
            {
                grippers[i].Location = new Point(xs[pos[i, 0]] - Gripper.SIDE_LENGTH / 2, ys[pos[i, 1]] - Gripper.SIDE_LENGTH / 2);
            }
        }

        #endregion

        #region state

        public bool CanRotate { get; set; }
        public bool CanCopy { get; set; }
        public bool CanMove { get; set; }
        public bool CanDrawOutsideCanvas { get; set; }
        /// <summary>Merged into the image as soon as it is drawn.</summary>
        public bool AutoFlatten { get; set; }
        public bool AutoSize { get; set; }
        /// <summary>One click draws it (text); otherwise a click without a drag draws nothing.</summary>
        public bool DrawOnClick { get; set; }
        public bool EnableGrippers { get; set; }
        public bool HideSelectionBorder { get; set; }

        public bool Selected
        {
            get { return selected; }
            set
            {
                if (selected != value)
                {
                    selected = value;
                    Invalidate();
                    OnPropertyChanged("Selected");
                }
            }
        }

        public EditStatus Status
        {
            get { return status; }
            set { status = value; }
        }

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>Repaints the element's area of the surface.</summary>
        public virtual void Invalidate()
        {
            if (parent != null && !parent.IsDisposed)
            {
                parent.Invalidate(DrawingBounds);
            }
        }

        /// <summary>Copies bounds and field values of another element.</summary>
        public virtual void CloneData(object srcObj)
        {
            DrawableContainer src = srcObj as DrawableContainer;
            if (src == null)
            {
                return;
            }
            ApplyBounds(new RectangleF(src.Left, src.Top, src.Width, src.Height));
            foreach (Field field in src.GetFields())
            {
                SetFieldValue(field.FieldType, field.Value);
            }
        }

        /// <summary>Called when drawing ends; false drops the element.</summary>
        public virtual bool InitContent()
        {
            return true;
        }

        #endregion

        #region fields

        protected void AddField(Type requestor, FieldType fieldType, object defaultValue, bool ignoreRequestorType)
        {
            AddField(editorConfig.CreateField(requestor, fieldType, defaultValue, ignoreRequestorType));
        }

        public bool GetFieldValueAsBool(FieldType fieldType)
        {
            object value = GetFieldValue(fieldType);
            return value != null && Convert.ToBoolean(value);
        }

        public int GetFieldValueAsInt(FieldType fieldType)
        {
            object value = GetFieldValue(fieldType);
            return value == null ? 0 : Convert.ToInt32(value);
        }

        public float GetFieldValueAsFloat(FieldType fieldType)
        {
            object value = GetFieldValue(fieldType);
            return value == null ? 0f : Convert.ToSingle(value);
        }

        public Color GetFieldValueAsColor(FieldType fieldType)
        {
            object value = GetFieldValue(fieldType);
            return value is Color ? (Color)value : Color.Empty;
        }

        public string GetFieldValueAsString(FieldType fieldType)
        {
            return GetFieldValue(fieldType) as string;
        }

        public DashStyle GetFieldValueAsDashStyle(FieldType fieldType)
        {
            object value = GetFieldValue(fieldType);
            return value is DashStyle ? (DashStyle)value : DashStyle.Solid;
        }

        #endregion

        #region filters

        public List<IFilter> Filters
        {
            get { return filters; }
        }

        public bool HasFilters
        {
            get { return filters.Count > 0; }
        }

        public void AddFilter(IFilter filter)
        {
            filter.Parent = this;
            filters.Add(filter);
        }

        public void RemoveFilter(IFilter filter)
        {
            filters.Remove(filter);
            filter.Parent = null;
        }

        #endregion

        #region drawing

        /// <summary>Draws the element itself.</summary>
        public abstract void Draw(Graphics graphics, Bitmap bmp, RenderMode renderMode);

        /// <summary>
        /// What the element list and flattening call: the filters (which read bmp, so they only
        /// work when a bitmap is given) over the bounds within clipRectangle, then the element and,
        /// while editing, its grippers.
        /// </summary>
        public virtual void DrawContent(Graphics graphics, Bitmap bmp, RenderMode renderMode, Rectangle clipRectangle)
        {
            if (HasFilters)
            {
                Rectangle drawingRect = Bounds;
                drawingRect.Intersect(clipRectangle);
                if (bmp != null && drawingRect.Width > 0 && drawingRect.Height > 0)
                {
                    foreach (IFilter filter in filters)
                    {
                        filter.Apply(graphics, bmp, drawingRect, renderMode);
                    }
                }
            }
            Draw(graphics, bmp, renderMode);
            if (renderMode == RenderMode.EDIT && Selected && EnableGrippers && !HideSelectionBorder && grippers != null)
            {
                foreach (Gripper gripper in grippers)
                {
                    gripper.Draw(graphics);
                }
            }
        }

        protected virtual Color SelectionBorderColor
        {
            get { return Color.FromArgb(255, 62, 62); }
        }

        protected virtual void DrawSelectionBorder(Graphics g, Rectangle rect)
        {
            if (rect.IsEmpty)
            {
                rect = Bounds;
            }
            using (Pen pen = new Pen(SelectionBorderColor))
            {
                pen.DashStyle = DashStyle.Dot;
                g.DrawRectangle(pen, rect);
            }
        }

        #endregion

        #region grippers

        protected void InitGrippers()
        {
            grippers = new Gripper[8];
            for (int i = 0; i < grippers.Length; i++)
            {
                grippers[i] = new Gripper(i);
            }
            DoLayout();
        }

        public void DisableAllGrippers()
        {
            if (grippers != null)
            {
                foreach (Gripper gripper in grippers)
                {
                    gripper.Enabled = false;
                }
            }
        }

        protected void SetGrippersStyle(Gripper.Style style)
        {
            if (grippers != null)
            {
                foreach (Gripper gripper in grippers)
                {
                    gripper.GripperStyle = style;
                }
            }
        }

        /// <summary>Lets an element correct the bounds a gripper drag gives.</summary>
        protected virtual void OnResizingBounds(Gripper gr, RectangleF boundsBeforeResize, ref RectangleF boundsAfterResize)
        {
        }

        /// <summary>Rounds the angle of a shift-drag; null leaves it free.</summary>
        protected virtual ScaleProcessor.IDoubleProcessor GetAngleRoundProcessor()
        {
            return null;
        }

        #endregion

        #region mouse

        public virtual bool ClickableAt(int x, int y)
        {
            return Bounds.Contains(x, y);
        }

        public virtual bool Contains(int x, int y)
        {
            return Bounds.Contains(x, y);
        }

        /// <summary>Drawing starts at the pressed point with no size.</summary>
        public virtual bool HandleMouseDown(int x, int y)
        {
            Left = boundsBeforeResize.X = x;
            Top = boundsBeforeResize.Y = y;
            return true;
        }

        /// <summary>
        /// The size follows the mouse from the start point. With Shift, an element with an angle
        /// processor keeps its line on the rounded angle.
        /// </summary>
        public virtual bool HandleMouseMove(int x, int y)
        {
            float w = x - Left, h = y - Top;
            ScaleProcessor.IDoubleProcessor processor = GetAngleRoundProcessor();
            if (processor != null && (Control.ModifierKeys & Keys.Shift) == Keys.Shift)
            {
                double length = Math.Sqrt(w * w + h * h);
                double angle = processor.Process(Math.Atan2(h, w) * 180 / Math.PI) * Math.PI / 180;
                w = (float)(length * Math.Cos(angle));
                h = (float)(length * Math.Sin(angle));
            }
            ApplyBounds(new RectangleF(Left, Top, w, h));
            return true;
        }

        public virtual void HandleMouseUp(int x, int y)
        {
        }

        public virtual void OnMouseDown(MouseEventArgs e)
        {
        }

        public virtual void OnMouseMove(MouseEventArgs e)
        {
        }

        public virtual void OnMouseUp(MouseEventArgs e)
        {
        }

        #endregion

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
        }
    }

    /// <summary>
    /// A square handle on an element's corner or side. Index 0-2 are the top row, 3 and 4 the
    /// middle of the left and right side, 5-7 the bottom row.
    /// </summary>
    internal class Gripper
    {
        public enum Style { Filled, Hollow }

        public static readonly int SIDE_LENGTH = DpiProcessor.GetScaledValue(7, ScaleXY.X);

        public Gripper(int position)
        {
            Position = position;
            Enabled = true;
        }

        public int Position { get; private set; }
        public bool Enabled { get; set; }
        public Style GripperStyle { get; set; }
        public Point Location { get; set; }

        public bool IsTop { get { return Position <= 2; } }
        public bool IsBottom { get { return Position >= 5; } }
        public bool IsLeft { get { return Position == 0 || Position == 3 || Position == 5; } }
        public bool IsRight { get { return Position == 2 || Position == 4 || Position == 7; } }

        public Rectangle Bounds
        {
            get { return new Rectangle(Location, new Size(SIDE_LENGTH, SIDE_LENGTH)); }
        }

        public void Draw(Graphics graphics)
        {
            if (!Enabled)
            {
                return;
            }
            if (GripperStyle == Style.Filled)
            {
                graphics.FillRectangle(Brushes.White, Bounds);
            }
            graphics.DrawRectangle(Pens.Black, Bounds);
        }
    }

    /// <summary>
    /// Rounding of a drag's angle: lines snap to multiples of 15 degrees.
    /// </summary>
    internal static class ScaleProcessor
    {
        public interface IDoubleProcessor
        {
            double Process(double value);
        }

        public class LineAngleRoundBehavior : IDoubleProcessor
        {
            public static readonly LineAngleRoundBehavior Instance = new LineAngleRoundBehavior();

            public double Process(double angle)
            {
                return Math.Round(angle / 15) * 15;
            }
        }
    }
}
