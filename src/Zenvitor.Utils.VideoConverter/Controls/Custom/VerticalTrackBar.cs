/*
 * A vertical slider whose Value runs from MinValue at the bottom to MaxValue at the top. Clicking
 * or dragging maps the mouse's Y position to a value, and the wheel moves it by Step. Every
 * accepted change recomputes curPos, the pixel row of the current value, then repaints and raises
 * ValueChanged. OnPaint draws a centered bar, filled with futureBrush above curPos and passedBrush
 * below it, crossed by a full-width marker line. curPos also changes on resize, because it depends
 * on Height.
 */
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Controls.Custom
{
    [DefaultEvent("ValueChanged")]
    [DefaultProperty("Value")]
    public class VerticalTrackBar : UserControl
    {
        /// <summary>
        /// These brushes and the pen are static and shared by every instance; the marker pen's
        /// width is scaled by DpiEx once, when the type initializes.
        /// </summary>
        private static readonly Brush passedBrush = new SolidBrush(Color.FromArgb(83, 166, 247));
        private static readonly Brush futureBrush = new SolidBrush(Color.FromArgb(217, 221, 222));
        private static readonly Pen nowPen = new Pen(Color.FromArgb(83, 166, 247), DpiEx.GetScaledValue(4, DpiEx.ScaleXY.X));
        /// <summary>
        /// Y pixel of the current value, kept within 0..Height-1 by UpdatePos.
        /// </summary>
        private int curPos;
        private int maxValue = 100;
        private int minValue;
        private Point mouseDownPos = Point.Empty;
        private bool mouseIsDown;
        private int val = 1;

        public VerticalTrackBar()
        {
            InitializeComponent();
            Step = 10;
        }

        [DefaultValue(0)]
        public int MinValue
        {
            get { return minValue; }

            set
            {
                if (minValue != value)
                {
                    minValue = value;
                    Invalidate();
                }
            }
        }

        [DefaultValue(100)]
        public int MaxValue
        {
            get { return maxValue; }

            set
            {
                if (maxValue != value)
                {
                    maxValue = value;
                    Invalidate();
                }
            }
        }

        [DefaultValue(1)]
        public int Value
        {
            get { return val; }

            set
            {
                // Out-of-range values are clamped rather than rejected; an unchanged value does
                // nothing and raises no event.
                var newVal = value > MaxValue ? MaxValue : value < MinValue ? MinValue : value;
                if (val != newVal)
                {
                    val = newVal;
                    // curPos is updated before Invalidate so the repaint draws the new position.
                    UpdatePos();
                    Invalidate();
                    ValueChanged.Raise(this, EventArgs.Empty);
                }
            }
        }

        [DefaultValue(10)]
        public int Step { get; set; }
        internal int CurPos { get { return curPos; } }

        public event EventHandler ValueChanged;

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            // curPos is derived from Height, so it must be recomputed after a resize.
            UpdatePos();
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);

            mouseIsDown = true;
            mouseDownPos = e.Location;
            // The press itself sets a value; mouse moves only change it while the button stays
            // down.
            MousePosToValue(e.Location);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);

            mouseIsDown = false;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (mouseIsDown)
                MousePosToValue(e.Location);
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);

            // The wheel is ignored while dragging; each direction moves by one Step, and Value's
            // setter clamps the result.
            if (!this.mouseIsDown)
            {
                if (e.Delta > 0)
                {
                    Value = Value + Step;
                    return;
                }
                if (e.Delta < 0)
                {
                    Value = Value - Step;
                    return;
                }
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            var padding = Padding;
            // The bar is half the inner width and offset by a quarter of it: Width 8 with no
            // padding gives w = 4, drawn from x = 2 to 6.
            var w = (Width - padding.Horizontal) / 2f;
            var half = w / 2f;

            var g = e.Graphics;
            g.SmoothingMode = SmoothingMode.AntiAlias;
            if (DpiEx.Scaled)
                g.PixelOffsetMode = PixelOffsetMode.Half;

            // yy is one row below curPos: futureBrush fills above it, and passedBrush fills from
            // it to the bottom.
            var yy = curPos + 1;
            g.FillRectangle(futureBrush, padding.Left + half, 0, w, yy);
            g.FillRectangle(passedBrush, padding.Left + half, yy, w, Height - 1 - yy);
            g.ResetClip();

            g.DrawLine(nowPen, 0, yy, Width, yy);
        }

        #region private methods

        private void MousePosToValue(Point pos)
        {
            // Rows at or past the edges snap to the limits: the bottom row or lower gives
            // MinValue, and row 0 or higher gives MaxValue.
            if (pos.Y >= Height - 1)
            {
                Value = MinValue;
                return;
            }
            if (pos.Y <= 0)
            {
                Value = MaxValue;
                return;
            }
            var cur = (Height - 1) - pos.Y;
            // With Height 150, range 0..100 and Y = 37, cur is 112, and 112/150*100 = 74.67
            // truncates to 74.
            Value = (int)((float)MinValue + (float)cur / (float)Height * (MaxValue - MinValue));
        }

        private void UpdatePos()
        {
            // Inverse of MousePosToValue: Value 75 in 0..100 with Height 150 gives cur 112 and
            // curPos 37.
            var cur = (int)((float)(Value - MinValue) / (MaxValue - MinValue) * Height);
            curPos = (Height - 1) - cur;
            // Clamping keeps the marker inside the control: at MaxValue, cur equals Height and
            // curPos would be -1, so it becomes 0.
            if (curPos < 0)
            {
                curPos = 0;
            }
            else if (curPos > Height - 1)
            {
                curPos = Height - 1;
            }
        }

        #endregion

        #region Windows Form 设计器生成的代码

        /// <summary>
        ///     必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        ///     清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region 组件设计器生成的代码

        /// <summary>
        ///     设计器支持所需的方法 - 不要
        ///     使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // VerticalTrackBar
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.BackColor = System.Drawing.Color.Transparent;
            this.Cursor = System.Windows.Forms.Cursors.Hand;
            this.DoubleBuffered = true;
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "VerticalTrackBar";
            this.Size = new System.Drawing.Size(8, 150);
            this.ResumeLayout(false);
        }

        #endregion

        #endregion
    }
}
