/*
 * Draws a selection rectangle with an animated dashed border on the owner form's graphics. A
 * WinForms timer ticks every 100 ms: it invalidates the owner so its paint code calls Draw again,
 * and advances the dash offset to make the dashes crawl. Draw uses a lighter dotted outline while
 * the selection is moving, and the full white-banded frame otherwise.
 */
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
    public class AnimateRectangle
    {
        public Form OwnerForm { get; private set; }

        /// <summary>
        /// WIDTH is how far the outer frame sits outside the selection. PEN_WIDTH is the thickness
        /// of the animated dashed line.
        /// </summary>
        static readonly int WIDTH = 4;
        static readonly int PEN_WIDTH = 2;

        private Pen dotPen = new Pen(Color.FromArgb(84, 170, 212));
        private Pen borderPen = new Pen(Color.FromArgb(84, 170, 212));
        private Pen halfBorderPen = new Pen(Color.FromArgb(84, 170, 212));

        private readonly int dashLenght = 5;
        /// <summary>
        /// dashPos cycles from 0 to 2*dashLenght-1, one dash plus one gap of the pattern, and then
        /// wraps.
        /// </summary>
        private int dashPos;
        private Timer timer;

        public AnimateRectangle(Form ownerForm)
        {
            this.SetPenStyles();
            this.OwnerForm = ownerForm;
            this.CreateTimer();
        }

        public void Start()
        {
            if (this.timer != null)
                this.timer.Start();
        }

        public void Stop()
        {
            if (this.timer != null)
                this.timer.Stop();
        }

        /// <summary>
        /// For rect (10,10,100,50): borderRect is (9,9,102,52), r is (6,6,108,58) and dotRect is
        /// (8,8,105,55). The white ring fills between r and borderRect, and the three outlines are
        /// drawn over it. An empty rectangle draws nothing.
        /// </summary>
        public void Draw(Graphics graphics, Rectangle rect, bool moving)
        {
            if (rect.Width == 0 || rect.Height == 0)
                return;

            Rectangle borderRect = rect;
            borderRect.Inflate(1, 1);

            if (moving)
            {
                graphics.DrawRectangle(halfBorderPen, borderRect);
            }
            else
            {
                Rectangle r = rect;
                r.Inflate(WIDTH, WIDTH);

                //把外层边框涂成白色
                using (Region region = new Region(r))
                {
                    region.Exclude(borderRect);
                    graphics.FillRegion(Brushes.White, region);
                }

                Rectangle dotRect = new Rectangle(rect.X - PEN_WIDTH, rect.Y - PEN_WIDTH, rect.Width + PEN_WIDTH * 2 + 1, rect.Height + PEN_WIDTH * 2 + 1);
                graphics.DrawRectangle(this.dotPen, dotRect);
                graphics.DrawRectangle(this.borderPen, borderRect);
                graphics.DrawRectangle(this.borderPen, r);
            }
        }

        /// <summary>
        /// The dashed pen uses equal dash and gap lengths of dashLenght. The moving-state pen uses
        /// a sparse 1-on, 4-off dot pattern at width 1.
        /// </summary>
        private void SetPenStyles()
        {
            this.dotPen.Width = PEN_WIDTH;
            this.dotPen.DashPattern = new float[2] { dashLenght, dashLenght };
            this.halfBorderPen.DashPattern = new float[2] { 1, 4 };
        }

        private void CreateTimer()
        {
            this.timer = new Timer();
            this.timer.Interval = 100;
            // Invalidate only schedules a repaint. The animation appears only if the owner's paint
            // handler calls Draw.
            this.timer.Tick += (a, b) =>
            {
                if (this.OwnerForm != null)
                    this.OwnerForm.Invalidate();  //重绘调用OnPaint 

                this.dashPos++;
                if (this.dashPos >= this.dashLenght * 2)
                    this.dashPos = 0;

                // The offset is negated so the pattern shifts one step per tick. Wrapping at 10
                // keeps the motion continuous.
                this.dotPen.DashOffset = -this.dashPos;
            };
        }

    }
}
