/*
 * A small borderless topmost form that serves as one handle on a rectangular region: the eight
 * edge and corner positions resize the region and MiddleCenter moves it. Mouse down stores the
 * screen point, and each later move stores the current point and raises MouseDownMoving while the
 * button is held. CalculateNewRegion adds the offset between those two points to a given start
 * rectangle, so that rectangle should be the region as it was at the press. The result is clamped
 * to the bounds of all screens and to a minimum size. CalculateTextLocation places a label beside
 * the handle, pulling it back inside the region when it would leave the handle's screen.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Drawing;
using SizingPosition = System.Drawing.ContentAlignment;

namespace Zenvitor.ScreenRecorderPro3.Forms
{
    public class SizingGripperForm : DirectDrawForm
    {
        /// <summary>
        /// Chooses which side of the handle the label goes on; while false the label sits outside
        /// the region and FixTextLocation may move it back in.
        /// </summary>
        private bool isInside = false; 
        private SizingPosition sizingPosition = SizingPosition.MiddleCenter;
        /// <summary>
        /// Color.FromArgb(int) reads the top byte as alpha, which is zero for this value, so the
        /// outer call forces it fully opaque; the width is one pixel scaled for DPI, and the pen is
        /// shared by every instance.
        /// </summary>
        private static Pen borderPen = new Pen(Color.FromArgb(255, Color.FromArgb(0x3EAAFD)), DpiHelper.GetScaledValue(1f, Helpers.ScaleXY.X));
        /// <summary>
        /// Set on mouse down and cleared on mouse up; MouseDownMoving is raised only while it is
        /// true.
        /// </summary>
        private bool mousIsDown;
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// FixRegion never lets the width or height on a dragged side fall below these 2 pixels,
        /// even when the drag crosses the opposite edge.
        /// </summary>
        private static readonly int MINWIDTH = 2;
        private static readonly int MINHEIGHT = 2;

        /// <summary>
        /// The setter acts only on a real change and refreshes the cursor so it matches the new
        /// edge or corner.
        /// </summary>
        [System.ComponentModel.DefaultValue(typeof(SizingPosition), "MiddleCenter")]
        public SizingPosition SizingPosition 
        {
        	get { return sizingPosition; }
            set
            {
                if (sizingPosition != value)
                {
                    sizingPosition = value;
                    UpdateCursor();
                }
            }
        }
        /// <summary>
        /// These four flags split the position into the edges that move; a center position sets
        /// neither flag on that axis, so FixRegion leaves that axis alone.
        /// </summary>
        private bool IsLeft
        {
            get
            {
                return SizingPosition == SizingPosition.TopLeft
                    || SizingPosition == SizingPosition.MiddleLeft
                    || SizingPosition == SizingPosition.BottomLeft;
            }
        }
        private bool IsRight
        {
            get
            {
                return SizingPosition == SizingPosition.TopRight
                    || SizingPosition == SizingPosition.MiddleRight
                    || SizingPosition == SizingPosition.BottomRight;
            }
        }
        private bool IsTop
        {
            get
            {
                return SizingPosition == SizingPosition.TopLeft
                    || SizingPosition == SizingPosition.TopCenter
                    || SizingPosition == SizingPosition.TopRight;
            }
        }
        private bool IsBottom
        {
            get
            {
                return SizingPosition == SizingPosition.BottomLeft
                    || SizingPosition == SizingPosition.BottomCenter
                    || SizingPosition == SizingPosition.BottomRight;
            }
        }
        /// <summary>
        /// Both points are in screen coordinates, so the offset between them stays right even as
        /// the form itself is moved during the drag.
        /// </summary>
        private Point MouseDownPosition { get; set; }
        private Point MouseCurPosition { get; set; }

        /// <summary>
        /// Starting with an empty delegate lets the event be raised with no subscriber and no null
        /// check.
        /// </summary>
        public event EventHandler MouseDownMoving = delegate { };

        public SizingGripperForm()
        {
            InitializeComponent();
        }

        public SizingGripperForm(SizingPosition position)
            : this()
        {
            // Goes through the property so the cursor is set to match the position.
            SizingPosition = position;
        }

        /// <summary>
        /// Each position changes only its own edges; an unknown value is treated like MiddleCenter
        /// and moves the region without resizing it.
        /// </summary>
        public Rectangle CalculateNewRegion(Rectangle startRegion)
        {
            switch (SizingPosition)
            {
                case SizingPosition.TopLeft:
                    return CalcRegionTopLeft(startRegion);
                case SizingPosition.TopCenter:
                    return CalcRegionTopCenter(startRegion);
                case SizingPosition.TopRight:
                    return CalcRegionTopRight(startRegion);
                case SizingPosition.MiddleLeft:
                    return CalcRegionMiddleLeft(startRegion);
                case SizingPosition.MiddleCenter:
                    return CalcRegionMiddleCenter(startRegion);
                case SizingPosition.MiddleRight:
                    return CalcRegionMiddleRight(startRegion);
                case SizingPosition.BottomLeft:
                    return CalcRegionBottomLeft(startRegion);
                case SizingPosition.BottomCenter:
                    return CalcRegionBottomCenter(startRegion);
                case SizingPosition.BottomRight:
                    return CalcRegionBottomRight(startRegion);
                default:
                    return CalcRegionMiddleCenter(startRegion);
            }
        }

        /// <summary>
        /// The point is computed from this form's own screen edges with a padding of 4 pixels
        /// scaled for DPI. For example, TopCenter placed outside with Left 100, Width 10, Top 50
        /// and text 40 by 20 gives x = 100 + (10 - 40) / 2 = 85 and y = 50 - 4 - 20 = 26, which is
        /// centered just above the handle.
        /// </summary>
        public Point CalculateTextLocation(Size textSize, Rectangle regionBounds)
        {
            int textPading = DpiHelper.GetScaledValue(4, ScaleXY.X);
            Point pt;
            switch (SizingPosition)
            {
                case SizingPosition.TopLeft:
                    pt = isInside ? new Point(this.Right + textPading, this.Bottom) : new Point(this.Left - textPading - textSize.Width, this.Top);
                    break;
                case SizingPosition.TopCenter:
                    pt = isInside ? new Point(this.Left + (this.Width - textSize.Width) / 2, this.Bottom + textPading) : new Point(this.Left + (this.Width - textSize.Width) / 2, this.Top - textPading - textSize.Height);
                    break;
                case SizingPosition.TopRight:
                    pt = isInside ? new Point(this.Left - textPading - textSize.Width, this.Bottom) : new Point(this.Right + textPading, this.Top);
                    break;
                case SizingPosition.MiddleLeft:
                    pt = isInside ? new Point(this.Right + textPading, this.Top + (this.Height - textSize.Height) / 2) : new Point(this.Left - textPading - textSize.Width, this.Top + (this.Height - textSize.Height) / 2);
                    break;
                case SizingPosition.MiddleRight:
                    pt = isInside ? new Point(this.Left - textPading - textSize.Width, this.Top + (this.Height - textSize.Height) / 2) : new Point(this.Right + textPading, this.Top + (this.Height - textSize.Height) / 2);
                    break;
                case SizingPosition.BottomLeft:
                    pt = isInside ? new Point(this.Right + textPading, this.Top) : new Point(this.Left - textPading - textSize.Width, this.Bottom - textSize.Height);
                    break;
                case SizingPosition.BottomCenter:
                    pt = isInside ? new Point(this.Left + (this.Width - textSize.Width) / 2, this.Top - textPading - textSize.Height) : new Point(this.Left + (this.Width - textSize.Width) / 2, this.Bottom + textPading);
                    break;
                case SizingPosition.BottomRight:
                    pt = isInside ? new Point(this.Left - textPading - textSize.Width, this.Top) : new Point(this.Right + textPading, this.Bottom - textSize.Height);
                    break;
                default:
                    pt = new Point(this.Right + textPading, this.Bottom + textPading);
                    break;
            }
            // Only an outside label is checked against the screen, and only when a non-empty
            // region is given to fall back into.
            if (!isInside && regionBounds.Width > 0 && regionBounds.Height > 0)
            {
                return FixTextLocation(pt, textSize, regionBounds);
            }
            return pt;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            UpdateCursor();
        }
        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            Invalidate();
        }
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            mousIsDown = true;
            // Records where the drag starts; the region offset is always measured from this point.
            MouseDownPosition = PointToScreen(e.Location);
        }
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            // Remembers the previous point so a move message at an unchanged position raises no
            // event.
            var lastPosition = MouseCurPosition;
            MouseCurPosition = PointToScreen(e.Location);
            if (mousIsDown && MouseCurPosition != lastPosition)
            {
                MouseDownMoving(this, EventArgs.Empty);
            }
        }
        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            mousIsDown = false;
        }

        protected override void DrawOnBitmapBuffer(Bitmap bitmap)
        {
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                // An alpha of 1 out of 255 leaves the background practically invisible while no
                // pixel is fully transparent.
                g.Clear(Color.FromArgb(1, Color.White));
                if (SizingPosition == SizingPosition.MiddleCenter)
                {
                    // The center handle draws the move image at 38 by 38 pixels, scaled for DPI
                    // and centered in the form.
                    Size size = DpiHelper.GetScaledSize(38, 38);
                    g.DrawImage(ResMgr.Table.RegionMoveBack, (Width - size.Width) / 2, (Height - size.Height) / 2, size.Width, size.Height);
                }
                else
                {
                    // Insets the border by the pen width minus one; with a 1 pixel pen this is 0,
                    // so the rectangle runs from 0,0 to Width - 1, Height - 1 and stays inside the
                    // bitmap.
                    float left = borderPen.Width - 1;
                    float top = borderPen.Width - 1;
                    g.DrawRectangle(borderPen, left, top, Width - 1 - left, Height - 1 - top);
                }
            }
        }

        private void UpdateCursor()
        {
            switch (SizingPosition)
            {
                case SizingPosition.TopLeft:
                case SizingPosition.BottomRight:
                    // A custom cursor is used when one is available; otherwise the standard system
                    // cursor for the same direction is used.
                    Cursor = Drawing.CustomCursors.SizeNWSE ?? Cursors.SizeNWSE;
                    break;
                case SizingPosition.TopRight:
                case SizingPosition.BottomLeft:
                    Cursor = Drawing.CustomCursors.SizeNESW ?? Cursors.SizeNESW;
                    break;
                case SizingPosition.TopCenter:
                case SizingPosition.BottomCenter:
                    Cursor = Drawing.CustomCursors.SizeNS ?? Cursors.SizeNS;
                    break;
                case SizingPosition.MiddleLeft:
                case SizingPosition.MiddleRight:
                    Cursor = Drawing.CustomCursors.SizeWE ?? Cursors.SizeWE;
                    break;
                default:
                    Cursor = Drawing.CustomCursors.SizeAll ?? Cursors.SizeAll;
                    break;
            }
        }

        /// <summary>
        /// Tests only the screen edges the label can cross for this position, using the screen that
        /// holds the handle. When the label would cross one, it moves inside the region at a margin
        /// of 6 pixels scaled for DPI. For example, TopLeft with the label starting left of the
        /// screen edge moves to the region's Left + 6, Top + 6.
        /// </summary>
        private Point FixTextLocation(Point pt, Size textSize, Rectangle regionBounds)
        {
            int MARGIN = DpiHelper.GetScaledValue(6, ScaleXY.X);
            Rectangle screenRect = Screen.FromHandle(Handle).Bounds;
            switch (SizingPosition)
            {
                case SizingPosition.TopLeft:
                    return pt.X >= screenRect.Left && pt.Y >= screenRect.Top ? pt : new Point(regionBounds.Left + MARGIN, regionBounds.Top + MARGIN);
                case SizingPosition.TopCenter:
                    return pt.Y >= screenRect.Top ? pt : new Point(pt.X, regionBounds.Top + MARGIN);
                case SizingPosition.TopRight:
                    return pt.X + textSize.Width <= screenRect.Right && pt.Y >= screenRect.Top ? pt : new Point(regionBounds.Right - MARGIN - textSize.Width, regionBounds.Top + MARGIN);
                case SizingPosition.MiddleLeft:
                    return pt.X >= screenRect.Left ? pt : new Point(regionBounds.Left + MARGIN, pt.Y);
                case SizingPosition.MiddleRight:
                    return pt.X + textSize.Width <= screenRect.Right ? pt : new Point(regionBounds.Right - MARGIN - textSize.Width, pt.Y);
                case SizingPosition.BottomLeft:
                    return pt.X >= screenRect.Left && pt.Y + textSize.Height <= screenRect.Bottom ? pt : new Point(regionBounds.Left + MARGIN, regionBounds.Bottom - MARGIN - textSize.Height);
                case SizingPosition.BottomCenter:
                    return pt.Y + textSize.Height <= screenRect.Bottom ? pt : new Point(pt.X, regionBounds.Bottom - MARGIN - textSize.Height);
                case SizingPosition.BottomRight:
                    return pt.X + textSize.Width <= screenRect.Right && pt.Y + textSize.Height <= screenRect.Bottom ? pt : new Point(regionBounds.Right - MARGIN - textSize.Width, regionBounds.Bottom - MARGIN - textSize.Height);
                default:
                    return pt;
            }
        }

        /// <summary>
        /// Moves the left and top edges by the drag while the right and bottom stay fixed. With
        /// start 100,100 200x150 and a drag of +20, -10, the result is x 120, width 180, y 90,
        /// height 160.
        /// </summary>
        private Rectangle CalcRegionTopLeft(Rectangle startRegion)
        {
            int dx = MouseCurPosition.X - MouseDownPosition.X;
            int x = startRegion.X + dx;
            int w = startRegion.Width - dx;
            int dy = MouseCurPosition.Y - MouseDownPosition.Y;
            int y = startRegion.Y + dy;
            int h = startRegion.Height - dy;
            FixRegion(ref x, ref y, ref w, ref h, startRegion);
            return new Rectangle(x, y, w, h);
        }

        /// <summary>
        /// Moves only the top edge; the bottom stays fixed.
        /// </summary>
        private Rectangle CalcRegionTopCenter(Rectangle startRegion)
        {
            int x = startRegion.X;
            int w = startRegion.Width;
            int dy = MouseCurPosition.Y - MouseDownPosition.Y;
            int y = startRegion.Y + dy;
            int h = startRegion.Height - dy;
            FixRegion(ref x, ref y, ref w, ref h, startRegion);
            return new Rectangle(x, y, w, h);
        }

        /// <summary>
        /// Moves the right edge by growing the width, and moves the top edge while the bottom stays
        /// fixed.
        /// </summary>
        private Rectangle CalcRegionTopRight(Rectangle startRegion)
        {
            int dx = MouseCurPosition.X - MouseDownPosition.X;
            int x = startRegion.X;
            int w = startRegion.Width + dx;
            int dy = MouseCurPosition.Y - MouseDownPosition.Y;
            int y = startRegion.Y + dy;
            int h = startRegion.Height - dy;
            FixRegion(ref x, ref y, ref w, ref h, startRegion);
            return new Rectangle(x, y, w, h);
        }

        /// <summary>
        /// Moves only the left edge; the right stays fixed.
        /// </summary>
        private Rectangle CalcRegionMiddleLeft(Rectangle startRegion)
        {
            int dx = MouseCurPosition.X - MouseDownPosition.X;
            int x = startRegion.X + dx;
            int w = startRegion.Width - dx;
            int y = startRegion.Y;
            int h = startRegion.Height;
            FixRegion(ref x, ref y, ref w, ref h, startRegion);
            return new Rectangle(x, y, w, h);
        }

        /// <summary>
        /// Moves the whole region without resizing it, clamped against the union of all screens.
        /// The right and bottom checks run last, so a region wider or taller than that union ends
        /// aligned to the right or bottom edge.
        /// </summary>
        private Rectangle CalcRegionMiddleCenter(Rectangle startRegion)
        {
            Rectangle allscreenbounds = ScreenHelper.GetAllScreenBounds();
            int dx = MouseCurPosition.X - MouseDownPosition.X;
            int x = startRegion.X + dx;
            if (x < allscreenbounds.Left)
            {
                x = allscreenbounds.Left;
            }
            if (x + startRegion.Width > allscreenbounds.Right)
            {
                x = allscreenbounds.Right - startRegion.Width;
            }
            int dy = MouseCurPosition.Y - MouseDownPosition.Y;
            int y = startRegion.Y + dy;
            if (y < allscreenbounds.Top)
            {
                y = allscreenbounds.Top;
            }
            if (y + startRegion.Height > allscreenbounds.Bottom)
            {
                y = allscreenbounds.Bottom - startRegion.Height;
            }
            return new Rectangle(x, y, startRegion.Width, startRegion.Height);
        }

        /// <summary>
        /// Grows or shrinks only the width; the left edge stays fixed.
        /// </summary>
        private Rectangle CalcRegionMiddleRight(Rectangle startRegion)
        {
            int dx = MouseCurPosition.X - MouseDownPosition.X;
            int x = startRegion.X;
            int w = startRegion.Width + dx;
            int y = startRegion.Y;
            int h = startRegion.Height;
            FixRegion(ref x, ref y, ref w, ref h, startRegion);
            return new Rectangle(x, y, w, h);
        }

        /// <summary>
        /// Moves the left edge while the right stays fixed, and grows or shrinks the height from a
        /// fixed top.
        /// </summary>
        private Rectangle CalcRegionBottomLeft(Rectangle startRegion)
        {
            int dx = MouseCurPosition.X - MouseDownPosition.X;
            int x = startRegion.X + dx;
            int w = startRegion.Width - dx;
            int dy = MouseCurPosition.Y - MouseDownPosition.Y;
            int y = startRegion.Y;
            int h = startRegion.Height + dy;
            FixRegion(ref x, ref y, ref w, ref h, startRegion);
            return new Rectangle(x, y, w, h);
        }

        /// <summary>
        /// Grows or shrinks only the height; the top edge stays fixed.
        /// </summary>
        private Rectangle CalcRegionBottomCenter(Rectangle startRegion)
        {
            int x = startRegion.X;
            int w = startRegion.Width;
            int dy = MouseCurPosition.Y - MouseDownPosition.Y;
            int y = startRegion.Y;
            int h = startRegion.Height + dy;
            FixRegion(ref x, ref y, ref w, ref h, startRegion);
            return new Rectangle(x, y, w, h);
        }

        /// <summary>
        /// Grows or shrinks both width and height while the top-left corner stays fixed.
        /// </summary>
        private Rectangle CalcRegionBottomRight(Rectangle startRegion)
        {
            int dx = MouseCurPosition.X - MouseDownPosition.X;
            int x = startRegion.X;
            int w = startRegion.Width + dx;
            int dy = MouseCurPosition.Y - MouseDownPosition.Y;
            int y = startRegion.Y;
            int h = startRegion.Height + dy;
            FixRegion(ref x, ref y, ref w, ref h, startRegion);
            return new Rectangle(x, y, w, h);
        }

        /// <summary>
        /// Clamps the moved edges against all screens and the minimum size while keeping the
        /// opposite edge at its start value. For a left edge with start right 300 and x at 305, the
        /// width would be -5, so it becomes 2 and x becomes 298. A right edge is capped so that
        /// start left plus width does not pass the screens' right edge.
        /// </summary>
        private void FixRegion(ref int x, ref int y, ref int w, ref int h, Rectangle startRegion)
        {
            Rectangle allscreenbounds = ScreenHelper.GetAllScreenBounds();
            if (IsLeft)
            {
                if (x < allscreenbounds.Left)
                {
                    x = allscreenbounds.Left;
                    // The width is taken again from the fixed right edge, so clamping x does not
                    // move the right side.
                    w = startRegion.Right - x;
                }
                if (w < MINWIDTH)
                {
                    w = MINWIDTH;
                    x = startRegion.Right - w;
                }
            }
            else if (IsRight)
            {
                if (startRegion.Left + w > allscreenbounds.Right)
                {
                    // Cuts the width so the right edge lands on the screens' right edge.
                    w = allscreenbounds.Right - startRegion.Left;
                }
                if (w < MINWIDTH)
                {
                    w = MINWIDTH;
                }
            }
            if (IsTop)
            {
                if (y < allscreenbounds.Top)
                {
                    y = allscreenbounds.Top;
                    // The height is taken again from the fixed bottom edge, so clamping y does not
                    // move the bottom side.
                    h = startRegion.Bottom - y;
                }
                if (h < MINHEIGHT)
                {
                    h = MINHEIGHT;
                    y = startRegion.Bottom - h;
                }
            }
            else if (IsBottom)
            {
                if (startRegion.Top + h > allscreenbounds.Bottom)
                {
                    // Cuts the height so the bottom edge lands on the screens' bottom edge.
                    h = allscreenbounds.Bottom - startRegion.Top;
                }
                if (h < MINHEIGHT)
                {
                    h = MINHEIGHT;
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The handle is a 10 by 10 borderless topmost window, kept out of the taskbar and placed
        /// by code rather than by Windows.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // SizingGripperForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.BackColor = Color.White;
            this.ClientSize = new System.Drawing.Size(10, 10);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "SizingGripperForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "SizingGripperForm";
            this.TopMost = true;
            this.ResumeLayout(false);
        }
    }
}
