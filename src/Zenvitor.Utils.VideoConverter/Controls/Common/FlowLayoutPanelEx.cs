/*
 * A FlowLayoutPanel that draws its own background and border. With a non-empty CornerRadius it
 * fills and outlines a rounded rectangle through DrawRoundRectangle, scaled by DpiEx; otherwise it
 * draws straight lines on the sides chosen in BorderSides. BackColor is shadowed by a plain
 * auto-property, so the color the user sets is stored apart from the base control's color and
 * copied to it on each paint. Like DataGridViewEx, it can let mouse hit-tests through to the
 * window beneath when ExStyleTransparent is set outside design mode, and it clips siblings and
 * children, double-buffers and hides focus cues.
 */
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    public class FlowLayoutPanelEx : FlowLayoutPanel
    {
        public FlowLayoutPanelEx()
        {
            // Sets the base control's color directly, because BackColor on this class is a
            // separate, shadowing property.
            base.BackColor = Color.Transparent;
            InitializeComponent();
            Font = Fonts.Font12;
            DoubleBuffered = ResizeRedraw = true;

            // (avoid getting transparent background)
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }

        public bool ExStyleTransparent { get; set; }

        public AnchorStyles BorderSides { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(Color), "")]
        public Color BorderColor { get; set; }

        [Category("Appearance")]
        [DefaultValue(typeof(ArcRadiusF), "0,0,0,0")]
        [Bindable(true)]
        public ArcRadiusF CornerRadius { get; set; }

        [DefaultValue(0)]
        [Bindable(true)]
        [Category("Appearance")]
        public int BorderThickness { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(Color), "Transparent")]
        public new Color BackColor { get; set; }

        public Cursor CursorDefault { get; set; }

        protected override Cursor DefaultCursor
        {
            get { return CursorDefault == null ? base.DefaultCursor : CursorDefault; }
        }

        protected override bool ShowFocusCues
        {
            get { return false; }
        }

        protected override CreateParams CreateParams
        {
            get
            {
                var cp = base.CreateParams;
                cp.Style |= (int)(CreateParamStyle.ClipSiblings | CreateParamStyle.ClipChildren);

                // avoid "sign" when DesignMode (avoid bad resize)
                if (!DesignMode)
                    cp.ExStyle |= (int)(ExStyleTransparent ? CreateParamExStyle.Transparent : 0);

                return cp;
            }
        }

        /// <summary>
        /// BackColor here is the shadowing property, so the base color set in the constructor stays
        /// as it is; ForeColor and BackgroundImageLayout go to the base control.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();

            BackColor = Color.Transparent;
            base.BackgroundImageLayout = ImageLayout.Center;
            base.ForeColor = Color.Transparent;
            this.Margin = new System.Windows.Forms.Padding(0);
            this.ResumeLayout(false);
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);

            if (m.Msg == (int)WindowsMessages.NCHITTEST && !DesignMode)
            {
                if (ExStyleTransparent)
                    m.Result = (IntPtr)(-1);
            }
        }

        public void PerformClick()
        {
            OnClick(EventArgs.Empty);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // Plain panels let the base control fill with the chosen color; rounded ones get
            // Color.Empty there, so the visible fill comes from the round rectangle drawn below
            // rather than from a square base fill.
            base.BackColor = this.CornerRadius.IsEmpty ? this.BackColor : Color.Empty;

            var r = this.ClientRectangle;

            var g = e.Graphics;

            if (!this.CornerRadius.IsEmpty)
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                if (DpiEx.Scaled)
                    g.PixelOffsetMode = PixelOffsetMode.Half;

                // A BorderThickness of zero or less still gives a 1-pixel pen; the border is
                // skipped only when BorderColor is empty, and the fill only when BackColor is
                // empty.
                using (var p = new Pen(this.BorderColor, this.BorderThickness > 0 ? this.BorderThickness : 1))
                using (var brush = new SolidBrush(this.BackColor))
                {
                    g.DrawRoundRectangle(new RoundRectangleArgs
                    {
                        Rectangle = r,
                        CornerRadius = this.CornerRadius,
                        DrawBackground = !brush.Color.IsEmpty,
                        BackgroundBrush = brush,
                        DrawBorder = !p.Color.IsEmpty,
                        BorderPen = p,
                        ScaleX = DpiEx.ScaleX,
                        ScaleY = DpiEx.ScaleY,
                    });
                }
            }
            else if (!this.BorderColor.IsEmpty && this.BorderSides != AnchorStyles.None)
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                // we don't use dpi scale property(ScaleY), because win-form framework would already use it
                using (var p = new Pen(this.BorderColor, DpiEx.GetScaledValue(this.BorderThickness > 0 ? this.BorderThickness : 1, DpiEx.ScaleXY.X)))
                {
                    // Each side is drawn on its outermost pixel row or column: for a 100x40 client
                    // area, the right line runs at x = 99 from y = 0 to 39, and the bottom line
                    // runs at y = 39.
                    if ((this.BorderSides & AnchorStyles.Left) == AnchorStyles.Left)
                        g.DrawLine(p, new Point(0, 0), new Point(0, r.Bottom - 1));

                    if ((this.BorderSides & AnchorStyles.Right) == AnchorStyles.Right)
                        g.DrawLine(p, new Point(r.Right - 1, 0), new Point(r.Right - 1, r.Bottom - 1));

                    if ((this.BorderSides & AnchorStyles.Top) == AnchorStyles.Top)
                        g.DrawLine(p, new Point(0, 0), new Point(r.Right - 1, 0));

                    if ((this.BorderSides & AnchorStyles.Bottom) == AnchorStyles.Bottom)
                        g.DrawLine(p, new Point(0, r.Bottom - 1), new Point(r.Right - 1, r.Bottom - 1));
                }
            }

            // Called after the border is drawn, so any Paint handlers draw on top of it.
            base.OnPaint(e);
        }
    }
}
