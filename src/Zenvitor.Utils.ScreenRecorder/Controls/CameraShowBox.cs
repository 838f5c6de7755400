/*
 * Provides a PictureBox that the user can drag or corner-resize with the left mouse button, kept
 * inside ParentBounds. Mouse down records the screen position and current bounds, then picks a
 * Status from the corner strip or interior that was hit. Mouse move applies the screen offset from
 * that press to the saved bounds, either as a move or a resize. Mouse up returns to Idle, where
 * moving the mouse only updates the cursor. Because every drag is computed from the press state
 * rather than the previous frame, errors do not accumulate. Assigning a new ParentBounds snaps the
 * box to that rectangle's bottom-right corner.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenRecorder.Controls
{
    public class CameraShowBox : PictureBox
    {
        /// <summary>
        /// Compared directly with Bounds, so it uses the same parent-client coordinates. Only a
        /// different value triggers the snap.
        /// </summary>
        public Rectangle ParentBounds 
        {
            get { return parentBounds; }
            set 
            { 
                if (parentBounds != value)
                {
                    parentBounds = value;
                    OnParentBoundsChanged();
                }
            }
        }
        /// <summary>
        /// Smallest size a resize can produce, shared by all instances.
        /// </summary>
        private static readonly Size MinSize = DpiProcessor.GetScaledSize(50, 50);

        /// <summary>
        /// Drag mode chosen at mouse down. The corner names use compass directions.
        /// </summary>
        private enum Status
        {
            Idle,
            ResizingNW,
            ResizingSE,
            ResizingNE,
            ResizingSW,
            Moving
        }
        private Status status;

        /// <summary>
        /// Stored in screen coordinates so offsets stay valid while the control moves under the
        /// cursor.
        /// </summary>
        private Point mouseDownPos = Point.Empty;
        /// <summary>
        /// Bounds at the moment of the press. Every move and resize is computed from these bounds.
        /// </summary>
        private Rectangle mouseDowningBounds = Rectangle.Empty;
        private Rectangle parentBounds = Rectangle.Empty;

        public CameraShowBox()
        {
            InitializeComponent();

            // init
            this.SetStyle(ControlStyles.ResizeRedraw, true);
            // Applies the ResizeRedraw style set above, so the image is repainted on every resize.
            this.UpdateStyles();
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);

            if (e.Button == MouseButtons.Left)
            {
                mouseDownPos = this.PointToScreen(e.Location);
                mouseDowningBounds = this.Bounds;

                // Only the left button sets a mode. A press outside every zone gives Idle.
                status = CheckPointInResizingStrip(e.Location);
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            // Any left-button release ends the drag.
            if (e.Button == MouseButtons.Left)
                status = Status.Idle;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (status == Status.Idle)
                OnMouseMoveIdle(e.Location);
            else if (status == Status.Moving)
                OnMouseMoveMoving(this.PointToScreen(e.Location));
            else
                OnMouseMoveResizing(this.PointToScreen(e.Location));
        }

        private void OnParentBoundsChanged()
        {
            // Snaps the box to the bottom-right corner. For example, parent Right 800 and Width
            // 160 give Left 640.
            this.Left = parentBounds.Right - this.Width;
            this.Top = parentBounds.Bottom - this.Height;
        }

        private void OnMouseMoveIdle(Point mousePos)
        {
            this.Cursor = GetCursor(mousePos);
        }

        private void OnMouseMoveResizing(Point mousePos)
        {
            int offsetX = mousePos.X - mouseDownPos.X;
            int offsetY = mousePos.Y - mouseDownPos.Y;

            Rectangle bounds = mouseDowningBounds;

            // The left and top edges follow the mouse. Width and height shrink by the same amount
            // only while the edge stays inside the parent. For example, X 100 and Width 200 moved
            // by -30 give X 70 and Width 230.
            if (status == Status.ResizingNW)
            {
                bounds.X += offsetX;
                if (bounds.X >= parentBounds.Left)
                    bounds.Width -= offsetX;
                bounds.Y += offsetY;
                if (bounds.Y >= parentBounds.Top)
                    bounds.Height -= offsetY;
            }
            else if (status == Status.ResizingNE)
            {
                // The right edge follows through the width, and the top edge behaves as in the NW
                // case.
                bounds.Width += offsetX;
                bounds.Y += offsetY;
                if (bounds.Y >= parentBounds.Top)
                    bounds.Height -= offsetY;
            }
            else if (status == Status.ResizingSW)
            {
                // The left edge behaves as in the NW case, and the bottom edge follows through the
                // height.
                bounds.X += offsetX;
                if (bounds.X >= parentBounds.Left)
                    bounds.Width -= offsetX;

                bounds.Height += offsetY;
            }
            else if (status == Status.ResizingSE)
            {
                // Only the right and bottom edges move.
                bounds.Width += offsetX;
                bounds.Height += offsetY;
            }
            else
                return;

            // Clamping order is: left edge into the parent, then minimum width keeping the right
            // edge fixed, then right edge into the parent, and the same vertically. For example, a
            // minimum of 50 with Width 30 and Right 300 becomes X 250 and Width 50.
            if (bounds.X <  parentBounds.Left)
                bounds.X = parentBounds.Left;
            if (bounds.Width <= MinSize.Width)
            {
                var right = bounds.Right;
                bounds.X = right - MinSize.Width;
                bounds.Width = MinSize.Width;
            }

            // Trimming the width here keeps the right edge from passing the parent.
            if (bounds.Right > parentBounds.Right)
                bounds.Width = parentBounds.Right - bounds.Left;

            if (bounds.Y < parentBounds.Top)
                bounds.Y = parentBounds.Top;
            if (bounds.Height <= MinSize.Height)
            {
                var bottom = bounds.Bottom;
                bounds.Y = bottom - MinSize.Height;
                bounds.Height = MinSize.Height;
            }

            if (bounds.Bottom > parentBounds.Bottom)
                bounds.Height = parentBounds.Bottom - bounds.Top;

            // On a change, the parent invalidates the area from the press and the new area, then
            // Update repaints both at once.
            if (this.Bounds != bounds)
            {
                this.Bounds = bounds;

                if (this.Parent != null)
                {
                    this.Parent.Invalidate(mouseDowningBounds);
                    this.Parent.Invalidate(this.Bounds);

                    this.Parent.Update();
                }
            }
        }

        private void OnMouseMoveMoving(Point mousePos)
        {
            // The new location is the press location plus the mouse offset, clamped so the whole
            // box stays inside ParentBounds. For example, a parent of 0 to 800 with Width 160
            // turns X 700 into X 640.
            int offsetX = mousePos.X - mouseDownPos.X;
            int offsetY = mousePos.Y - mouseDownPos.Y;

            var newLocation = new Point(mouseDowningBounds.Left + offsetX,
                                        mouseDowningBounds.Top + offsetY);

            // 边界控制
            if (newLocation.X < parentBounds.Left)
                newLocation.X = parentBounds.Left;
            else if (newLocation.X + mouseDowningBounds.Width > parentBounds.Right)
                newLocation.X = parentBounds.Right - mouseDowningBounds.Width;
            if (newLocation.Y < parentBounds.Top)
                newLocation.Y = parentBounds.Top;
            else if (newLocation.Y + mouseDowningBounds.Height > parentBounds.Bottom)
                newLocation.Y = parentBounds.Bottom - mouseDowningBounds.Height;

            // Moving never changes the size.
            this.Location = newLocation;
        }

        /// <summary>
        /// Hit test in client coordinates. Each corner zone is a square whose side is 10 scaled by
        /// the X factor, with inclusive edges. Corners are checked before the interior, so an edge
        /// point outside a corner counts as Moving.
        /// </summary>
        private Status CheckPointInResizingStrip(Point pt)
        {
            var scaledValue = DpiProcessor.GetScaledValue(10, ScaleXY.X);

            var boundsNow = this.DisplayRectangle;
            if (pt.X >= boundsNow.Left && pt.X <= boundsNow.Left + scaledValue)
            {
                if (pt.Y >= boundsNow.Top && pt.Y <= boundsNow.Top + scaledValue)
                    return Status.ResizingNW;
                if (pt.Y >= boundsNow.Bottom - scaledValue && pt.Y <= boundsNow.Bottom)
                    return Status.ResizingSW;
            }

            if (pt.X >= boundsNow.Right - scaledValue && pt.X <= boundsNow.Right)
            {
                if (pt.Y >= boundsNow.Top && pt.Y <= boundsNow.Top + scaledValue)
                    return Status.ResizingNE;
                if (pt.Y >= boundsNow.Bottom - scaledValue && pt.Y <= boundsNow.Bottom)
                    return Status.ResizingSE;
            }

            if (boundsNow.Contains(pt))
                return Status.Moving;

            return Status.Idle;
        }

        /// <summary>
        /// Uses the same zones and order as CheckPointInResizingStrip, so the cursor matches what a
        /// press would do. NW/SE show one diagonal arrow and NE/SW the other.
        /// </summary>
        private Cursor GetCursor(Point pt)
        {
            var scaledValue = DpiProcessor.GetScaledValue(10, ScaleXY.X);

            var boundsNow = this.DisplayRectangle;
            if (pt.X >= boundsNow.Left && pt.X <= boundsNow.Left + scaledValue)
            {
                if (pt.Y >= boundsNow.Top && pt.Y <= boundsNow.Top + scaledValue)
                    return Cursors.SizeNWSE;
                if (pt.Y >= boundsNow.Bottom - scaledValue && pt.Y <= boundsNow.Bottom)
                    return Cursors.SizeNESW;
            }
            if (pt.X >= boundsNow.Right - scaledValue && pt.X <= boundsNow.Right)
            {
                if (pt.Y >= boundsNow.Top && pt.Y <= boundsNow.Top + scaledValue)
                    return Cursors.SizeNESW;
                if (pt.Y >= boundsNow.Bottom - scaledValue && pt.Y <= boundsNow.Bottom)
                    return Cursors.SizeNWSE;
            }
            if (boundsNow.Contains(pt))
                return Cursors.SizeAll;

            return Cursors.Default;
        }

        #region 设计器代码

        private System.ComponentModel.IContainer components;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The black background and stretched image make the picture fill whatever size the user
        /// drags it to.
        /// </summary>
        private void InitializeComponent()
        {
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            this.SuspendLayout();
            // 
            // CameraShowBox
            // 
            this.BackColor = System.Drawing.Color.Black;
            this.SizeMode = PictureBoxSizeMode.StretchImage;
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion
    }
}
