/*
 * Plays a short expanding-rectangle animation on a borderless, partly transparent form and then
 * closes it. OnLoad centres a 20x10 rectangle and precomputes a per-tick growth step for each
 * axis. OnShown starts the designer's 30 ms timer. Each tick inflates the rectangle, raises the
 * opacity and repaints; OnPaint draws corner grippers and a dashed border around it. After 40
 * ticks the timer stops and the form closes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.Forms
{
    public partial class RecRegionAnimateForm : BaseForm
    {
        /// <summary>
        /// Gripper sizes scaled for DPI: the horizontal pieces are 52x6 and the vertical pieces
        /// 6x52 before scaling.
        /// </summary>
        private static readonly int hGripperWidth = DpiHelper.GetScaledValue(52, ScaleXY.X);
        private static readonly int hGripperHeight = DpiHelper.GetScaledValue(6, ScaleXY.Y);
        private static readonly int vGripperWidth = DpiHelper.GetScaledValue(6, ScaleXY.X);
        private static readonly int vGripperHeight = DpiHelper.GetScaledValue(52, ScaleXY.Y);

        private static readonly Pen borderPen1 = new Pen(Color.FromArgb(243, 68, 68)) { DashPattern = new float[] { 3, 3 } };
        private static readonly Pen borderPen2 = new Pen(Color.FromArgb(1, Color.White), 4);
        private static readonly Pen gripperPen = new Pen(Color.FromArgb(243, 68, 68), 4);
        private static readonly Brush gripperBrush = new SolidBrush(Color.FromArgb(243, 68, 68));
        private static readonly Brush gripperBackBrush = new SolidBrush(Color.FromArgb(243, 68, 68));

        /// <summary>
        /// Per-tick inflate amounts. Inflate adds each value on both sides, so the width grows by
        /// twice the value.
        /// </summary>
        private int[] xdiffs, ydiffs;
        private int tickCount;
        /// <summary>
        /// Tick count for the whole animation; at 30 ms a tick, the animation lasts about 1.2
        /// seconds.
        /// </summary>
        private readonly int totalTickCount = 40;
        private Rectangle showRect = Rectangle.Empty;

        public RecRegionAnimateForm()
        {
            InitializeComponent();
            this.SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);

            DisableUserClose = true;
            // AliceBlue is both the background and the transparency key, so only the painted
            // gripper and border pixels show.
            TransparencyKey = BackColor = Color.AliceBlue;
            Opacity = 0.6;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            var startSize = new Size(20, 10);
            // The starting rectangle is centred in the form.
            showRect = new Rectangle((this.Width - startSize.Width) / 2, (this.Height - startSize.Height) / 2, startSize.Width, startSize.Height);

            var xlist = new List<int>();
            // Average growth per side per tick. For a width of 820 it is 800/2/40 = 10.
            var dw = (this.Width - startSize.Width) / 2 / totalTickCount;
            for (int i = 0; i < totalTickCount; i++)
            {
                // The step grows by 2 each tick from below the average: 10-(20-i)*2 gives -30 at
                // i=0 and 48 at i=39. Values of 0 or less become 1, so the growth starts slow and
                // speeds up.
                var rw = dw - (totalTickCount / 2 - i) * 2;
                xlist.Add(rw > 0 ? rw : 1);
            }
            xdiffs = xlist.ToArray();

            xlist.Clear();
            var dh = (this.Height - startSize.Height) / 2 / totalTickCount;
            for (int i = 0; i < totalTickCount; i++)
            {
                var rw = dh - (totalTickCount / 2 - i) * 2;
                xlist.Add(rw > 0 ? rw : 1);
            }
            ydiffs = xlist.ToArray();
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);

            // The timer starts only after OnLoad has built xdiffs and ydiffs, which timer_Tick
            // indexes.
            timer.Start();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            // Nothing is drawn before OnLoad sets a starting rectangle.
            if (showRect.IsEmpty)
            {
                return;
            }

            var g = e.Graphics;
            // While the rectangle is too small for two grippers per side, only a plain outline is
            // drawn.
            if (showRect.Width < hGripperWidth * 2 || showRect.Height < vGripperHeight * 2)
            {
                g.DrawRectangle(gripperPen, showRect);
                return;
            }

            // left top
            g.FillRectangle(gripperBackBrush, showRect.Left, showRect.Top, hGripperWidth, hGripperHeight);
            // Each gripper is filled twice, the second fill inset by one pixel; both brushes use
            // the same colour.
            g.FillRectangle(gripperBrush, showRect.Left + 1, showRect.Top + 1, hGripperWidth - 2, hGripperHeight - 1);
            // right top
            g.FillRectangle(gripperBackBrush, showRect.Right - hGripperWidth, showRect.Top, hGripperWidth, hGripperHeight);
            g.FillRectangle(gripperBrush, showRect.Right - hGripperWidth + 1, showRect.Top + 1, hGripperWidth - 2, hGripperHeight - 1);
            // left bottom
            g.FillRectangle(gripperBackBrush, showRect.Left, showRect.Bottom - hGripperHeight, hGripperWidth, hGripperHeight);
            g.FillRectangle(gripperBrush, showRect.Left + 1, showRect.Bottom - hGripperHeight, hGripperWidth - 2, hGripperHeight - 1);
            // right bottom
            g.FillRectangle(gripperBackBrush, showRect.Right - hGripperWidth, showRect.Bottom - hGripperHeight, hGripperWidth, hGripperHeight);
            g.FillRectangle(gripperBrush, showRect.Right - hGripperWidth + 1, showRect.Bottom - hGripperHeight, hGripperWidth - 2, hGripperHeight - 1);

            //left top
            g.FillRectangle(gripperBackBrush, showRect.Left, showRect.Top, vGripperWidth, vGripperHeight);
            g.FillRectangle(gripperBrush, showRect.Left + 1, showRect.Top + 1, vGripperWidth - 1, vGripperHeight - 2);
            // left bottom vertical gripper
            g.FillRectangle(gripperBackBrush, showRect.Left, showRect.Bottom - vGripperHeight, vGripperWidth, vGripperHeight);
            g.FillRectangle(gripperBrush, showRect.Left + 1, showRect.Bottom - vGripperHeight + 1, vGripperWidth - 1, vGripperHeight - 2);

            // right top vertical gripper
            g.FillRectangle(gripperBackBrush, showRect.Right - vGripperWidth, showRect.Top, vGripperWidth, vGripperHeight);
            g.FillRectangle(gripperBrush, showRect.Right - vGripperWidth, showRect.Top + 1, vGripperWidth - 1, vGripperHeight - 2);
            // right bottom vertical gripper
            g.FillRectangle(gripperBackBrush, showRect.Right - vGripperWidth, showRect.Bottom - vGripperHeight, vGripperWidth, vGripperHeight);
            g.FillRectangle(gripperBrush, showRect.Right - vGripperWidth, showRect.Bottom - vGripperHeight + 1, vGripperWidth - 1, vGripperHeight - 2);

            // Two pen passes just inside the grippers; borderPen2 has an alpha of 1.
            g.DrawRectangle(borderPen2, showRect.Left + vGripperWidth / 2, showRect.Top + hGripperHeight / 2, showRect.Width - vGripperWidth * 2 + 4, showRect.Height - hGripperHeight * 2 + 4);
            g.DrawRectangle(borderPen2, showRect.Left + vGripperWidth - 1, showRect.Top + hGripperHeight - 1, showRect.Width - vGripperWidth * 2 + 1, showRect.Height - hGripperHeight * 2 + 1);

            // The dashed edges run between the grippers, not over them.
            g.DrawLine(borderPen1, showRect.Left + hGripperWidth, showRect.Top + hGripperHeight - 1, showRect.Right - hGripperWidth, showRect.Top + hGripperHeight - 1);
            g.DrawLine(borderPen1, showRect.Right - vGripperWidth, showRect.Top + vGripperHeight, showRect.Right - vGripperWidth, showRect.Bottom - vGripperHeight);
            g.DrawLine(borderPen1, showRect.Right - hGripperWidth, showRect.Bottom - hGripperHeight, showRect.Left + hGripperWidth, showRect.Bottom - hGripperHeight);
            g.DrawLine(borderPen1, showRect.Left + vGripperWidth - 1, showRect.Bottom - vGripperHeight - 1, showRect.Left + vGripperWidth - 1, showRect.Top + vGripperHeight);

        }
        private void timer_Tick(object sender, EventArgs e)
        {
            // Indexes are bounds-checked, so a tick past the arrays inflates by zero.
            showRect.Inflate(tickCount >= 0 && tickCount < xdiffs.Length ? xdiffs[tickCount] : 0,
                tickCount >= 0 && tickCount < ydiffs.Length ? ydiffs[tickCount] : 0);
            // Opacity rises from 0.6 by 0.03 a tick and is capped at 1, which it reaches on the
            // 14th tick.
            Opacity = (Opacity + 0.03) > 1 ? 1 : Opacity + 0.03;
            // Refresh repaints at once instead of waiting for the next paint message.
            this.Refresh();
            tickCount++;
            // The 40th tick stops the timer and closes the form.
            if (tickCount >= totalTickCount)
            {
                timer.Stop();
                DoClose();
            }
        }
    }
}
