/*
 * Hosts a text box (txtInput) in a small window that must stay inside ParentEditRegion, the
 * rectangle it is placed over. Setting the region recomputes the text box's maximum size. LoadSize
 * and the size-change handler clamp the window back into the region. Dragging with the left button
 * moves the window only while it stays inside the region, then raises MovingEnd and returns focus
 * to the text box.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using log4net;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class RecTextInputWindow : Window
    {
        private ILog log = LogManager.GetLogger(typeof(RecTextInputWindow));

        /// <summary>
        /// True from a left-button press until its release; OnMouseMove moves the window only while
        /// it is set.
        /// </summary>
        private bool mouseDownMoving = false;
        /// <summary>
        /// Window position and screen-pixel mouse position captured at the press; each drag step is
        /// computed as an offset from these, not from the previous step.
        /// </summary>
        private Point mouseDownFormLocation;
        private Point mouseDownMousePosition;

        private Rect parentEditRegion;

        public string InputedText
        {
            get { return this.txtInput.Text; }
        }

        /// <summary>
        /// Assigning an equal rectangle does nothing; a changed one is logged and re-limits the
        /// text box size.
        /// </summary>
        public Rect ParentEditRegion
        {
            get { return parentEditRegion; }
            set
            {
                if (parentEditRegion != value)
                {
                    log.DebugFormat("ParentEditRegion set: {0}.", value.ToString());
                    parentEditRegion = value;
                    UpdateTextboxMaxSize();
                }
            }
        }

        public TextBox TextBox
        {
            get { return this.txtInput; }
        }

        /// <summary>
        /// Starts with an empty handler, so MovingEnd() can be invoked with no subscribers.
        /// </summary>
        public event Action MovingEnd = delegate { };

        public RecTextInputWindow()
        {
            InitializeComponent();

            Loaded += OnLoaded;

            // Starts at 1 unit wide and 42 high.
            this.Width = 1;
            this.Height = 42;
        }

        public Rect GetBounds()
        {
            return new Rect(this.Left, this.Top, this.Width, this.Height);
        }

        public void SetBounds(double left, double top, double width, double height)
        {
            this.Left = left;
            this.Top = top;
            this.Width = width;
            this.Height = height;
        }

        public void SetTextColor(Color color)
        {
            // Requires Foreground to already be a SolidColorBrush, since the cast fails otherwise;
            // a new brush is made only when the colour differs.
            if (((SolidColorBrush)txtInput.Foreground).Color != color)
            {
                txtInput.Foreground = new SolidColorBrush(color);
            }
        }

        public void SetTextFontSize(double fontSize)
        {
            // Sizes of 5 or less are ignored. MinHeight is 1.4 times the font size, e.g. 20 gives
            // 28, leaving room for one line.
            if (fontSize > 5)
            {
                txtInput.FontSize = fontSize;
                txtInput.MinHeight = fontSize * 1.4;
            }
        }

        /// <summary>
        /// Places the window at (left, top) but clamps each axis into ParentEditRegion using the
        /// actual size. The right or bottom overflow is tested before the left or top one, so it
        /// wins when both apply. Example: region Left 100, Right 500, ActualWidth 120, left 450
        /// gives 570 &gt; 500, so Left becomes 380.
        /// </summary>
        public void LoadSize(double left, double top)
        {
            if (left >= parentEditRegion.Left && left + ActualWidth <= parentEditRegion.Right)
            {
                this.Left = left;
            }
            else if (left + this.ActualWidth > parentEditRegion.Right)
            {
                this.Left = parentEditRegion.Right - this.ActualWidth;
            }
            else if (left < parentEditRegion.Left)
            {
                this.Left = parentEditRegion.Left;
            }

            if (top >= parentEditRegion.Top && top + this.ActualHeight <= parentEditRegion.Bottom)
            {
                this.Top = top;
            }
            else if (top + this.ActualHeight > parentEditRegion.Bottom)
            {
                this.Top = parentEditRegion.Bottom - this.ActualHeight;
            }
            else if (top < parentEditRegion.Top)
            {
                this.Top = parentEditRegion.Top;
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Hooked only after loading, so the initial 1 x 42 sizing in the constructor is not
            // clamped against a region that may still be unset.
            this.SizeChanged += OnSizeChanged;
        }

        /// <summary>
        /// Keeps the window inside the region as it grows, leaving the text box's right and bottom
        /// margins as a gap. Left and top are checked after right and bottom, so they win when the
        /// window is larger than the region. Example: Right 500, margin 10, new width 200, Left 350
        /// gives 550 &gt; 490, so Left becomes 290.
        /// </summary>
        private void OnSizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (this.Left + e.NewSize.Width > parentEditRegion.Right - this.txtInput.Margin.Right)
            {
                this.Left = parentEditRegion.Right - e.NewSize.Width - this.txtInput.Margin.Right;
            }
            if (this.Left < parentEditRegion.Left)
            {
                this.Left = parentEditRegion.Left;
            }

            if (this.Top + e.NewSize.Height > parentEditRegion.Bottom - this.txtInput.Margin.Bottom)
            {
                this.Top = parentEditRegion.Bottom - e.NewSize.Height - this.txtInput.Margin.Bottom;
            }
            if (this.Top < parentEditRegion.Top)
            {
                this.Top = parentEditRegion.Top;
            }
        }

        private void UpdateTextboxMaxSize()
        {
            log.DebugFormat("This' location: {0}, {1}.", this.Left, this.Top);
            log.DebugFormat("Current ParentEditRegion set: {0}.", this.ParentEditRegion.ToString());

            // Width of the region minus the text box's side margins, e.g. 800 - 5 - 5 = 790.
            // Values of zero or less, such as from an empty default region, leave the current
            // limit unchanged.
            double w = this.ParentEditRegion.Width - txtInput.Margin.Left - txtInput.Margin.Right;
            log.DebugFormat("w: {0}.", w);
            if (w > 0)
            {
                this.txtInput.MaxWidth = w;
            }

            double h = this.ParentEditRegion.Height - txtInput.Margin.Top - txtInput.Margin.Bottom;
            log.DebugFormat("h: {0}.", h);
            if (h > 0)
            {
                this.txtInput.MaxHeight = h;
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);

            this.mouseDownMoving = true;
            this.mouseDownFormLocation = new Point(this.Left, this.Top);
            // Converted to screen coordinates so the drag offset does not depend on the window,
            // which itself moves.
            this.mouseDownMousePosition = this.PointToScreen(e.GetPosition(this));
            this.CaptureMouse();
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (mouseDownMoving)
            {
                Point currentLocation = this.PointToScreen(e.GetPosition(this));
                // The screen-pixel offset is divided by DpiHelper's X factor before being added to
                // the saved Left. Each axis is applied separately: a step that would cross the
                // region's edge on one axis leaves that axis in place but still moves the other.
                double newLeft = this.mouseDownFormLocation.X + (currentLocation.X - this.mouseDownMousePosition.X) / DpiHelper.DpiScaleFactorX;
                if (newLeft >= this.parentEditRegion.Left && newLeft + this.Width <= this.parentEditRegion.Right)
                {
                    this.Left = newLeft;
                }
                double newTop = this.mouseDownFormLocation.Y + (currentLocation.Y - this.mouseDownMousePosition.Y) / DpiHelper.DpiScaleFactorY;
                if (newTop >= this.parentEditRegion.Top && newTop + this.Height <= this.parentEditRegion.Bottom)
                {
                    this.Top = newTop;
                }
            }
        }

        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);

            // Only a drag that began with a press in this window ends here. MovingEnd is raised
            // before capture is released and focus returns to the text box.
            if (mouseDownMoving)
            {
                mouseDownMoving = false;
                MovingEnd();
                this.ReleaseMouseCapture();
                this.txtInput.Focus();
            }
        }
    }
}
