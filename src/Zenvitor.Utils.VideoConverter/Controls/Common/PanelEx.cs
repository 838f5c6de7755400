/*
 * A Panel version of the same pattern. OnPaint draws a rounded fill or side border lines before
 * base.OnPaint, a hiding BackColor is copied to the base background only while CornerRadius is
 * empty, and an ExStyleTransparent switch is read by CreateParams and WndProc. It also lets
 * callers turn off the automatic scroll that a scrolling panel performs when a child control
 * becomes active.
 */
namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    using System;
    using System.ComponentModel;
    using System.Windows.Forms;

    using Zenvitor.Utils.VideoConverter.Controls.Utils;
    using Zenvitor.Utils.VideoConverter.Global;
    using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

    using CustomTypes;

    using System.Drawing;
    using System.Drawing.Drawing2D;

    public class PanelEx : Panel
    {
        #region " Constructor "

        public PanelEx()
        {
            // Set on the base first. InitializeComponent then sets the hiding BackColor to
            // Transparent, and OnPaint copies that to the base while CornerRadius is empty.
            base.BackColor = Color.Transparent;
            this.InitializeComponent();
            this.Font = Fonts.Font12;
            this.DoubleBuffered = this.ResizeRedraw = true;
            this.SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            this.SetStyle(ControlStyles.Opaque, false);
        }

        #endregion

        #region " Properties "

        /// <summary>
        /// Unlike the designer check in CreateParams, WndProc here applies the -1 hit-test result
        /// whenever this is true, in design mode as well.
        /// </summary>
        public bool ExStyleTransparent { get; set; }

        /// <summary>
        /// When true, ScrollToControl returns the current AutoScrollPosition, so focusing a child
        /// that is partly out of view leaves the scroll position unchanged.
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(false)]
        public bool NoScrollToControl { get; set; }

        public AnchorStyles BorderSides { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(Color), "")]
        public Color BorderColor { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(ArcRadiusF), "0,0,0,0")]
        public ArcRadiusF CornerRadius { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(0)]
        public int BorderThickness { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(Color), "Transparent")]
        public Color BackColor { get; set; }

        public Cursor CursorDefault { get; set; }

        protected override Cursor DefaultCursor => this.CursorDefault ?? base.DefaultCursor;

        protected override bool ShowFocusCues => false;

        protected override CreateParams CreateParams
        {
            get
            {
                var createparams = base.CreateParams;

                createparams.Style |= Convert.ToInt32(CreateParamStyle.ClipSiblings | CreateParamStyle.ClipChildren);

                if (!this.DesignMode)
                {
                    createparams.ExStyle |= (int)(this.ExStyleTransparent ? CreateParamExStyle.Transparent : 0);
                }

                return createparams;
            }
        }

        #endregion

        #region " Methods "

        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.BackColor = Color.Transparent;
            // 
            // PanelEx
            // 
            this.BackgroundImageLayout = ImageLayout.Center;
            this.ForeColor = Color.Transparent;
            this.Margin = new System.Windows.Forms.Padding(0);
            this.ResumeLayout(false);
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
            if (m.Msg == (int)WindowsMessages.NCHITTEST && this.ExStyleTransparent)
            {
                // -1 (HTTRANSPARENT) replaces whatever hit-test code the base produced, so clicks
                // on the panel reach the window beneath.
                m.Result = (IntPtr)(-1);
            }
        }

        public void PerformClick()
        {
            this.OnClick(EventArgs.Empty);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // Reassigned on every paint. A set radius forces Color.Empty here, so the background
            // colour appears only inside the rounded outline drawn below.
            base.BackColor = this.CornerRadius.IsEmpty ? this.BackColor : Color.Empty;
            var rect = this.ClientRectangle;
            Graphics g = e.Graphics;
            if (!this.CornerRadius.IsEmpty)
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                if (DpiEx.Scaled)
                {
                    g.PixelOffsetMode = PixelOffsetMode.Half;
                }
                // A thickness of 0 or less falls back to a 1-pixel pen, unscaled in this branch;
                // DrawRoundRectangle receives ScaleX and ScaleY separately.
                using (var pen = new Pen(this.BorderColor, this.BorderThickness > 0 ? this.BorderThickness : 1))
                {
                    using (var solidBrush = new SolidBrush(this.BackColor))
                    {
                        g.DrawRoundRectangle(new RoundRectangleArgs
                        {
                            Rectangle = rect,
                            CornerRadius = this.CornerRadius,
                            DrawBackground = !solidBrush.Color.IsEmpty,
                            BackgroundBrush = solidBrush,
                            DrawBorder = !pen.Color.IsEmpty,
                            BorderPen = pen,
                            ScaleX = DpiEx.ScaleX,
                            ScaleY = DpiEx.ScaleY
                        });
                    }
                }
            }
            else if (!this.BorderColor.IsEmpty && this.BorderSides != AnchorStyles.None)
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                // The pen width is DPI-scaled only in this branch. On a 200-pixel-wide panel the
                // right edge is drawn at x = 199, so the line stays inside the client area.
                using (var pen = new Pen(this.BorderColor, DpiEx.GetScaledValue(this.BorderThickness > 0 ? this.BorderThickness : 1f, DpiEx.ScaleXY.X)))
                {
                    if ((this.BorderSides & AnchorStyles.Left) == AnchorStyles.Left)
                    {
                        g.DrawLine(pen, new Point(0, 0), new Point(0, rect.Bottom - 1));
                    }
                    if ((this.BorderSides & AnchorStyles.Right) == AnchorStyles.Right)
                    {
                        g.DrawLine(pen, new Point(rect.Right - 1, 0), new Point(rect.Right - 1, rect.Bottom - 1));
                    }
                    if ((this.BorderSides & AnchorStyles.Top) == AnchorStyles.Top)
                    {
                        g.DrawLine(pen, new Point(0, 0), new Point(rect.Right - 1, 0));
                    }
                    if ((this.BorderSides & AnchorStyles.Bottom) == AnchorStyles.Bottom)
                    {
                        g.DrawLine(pen, new Point(0, rect.Bottom - 1), new Point(rect.Right - 1, rect.Bottom - 1));
                    }
                }
            }
            // Runs after the custom drawing, so Paint event handlers raised by the base draw on
            // top of the fill and borders.
            base.OnPaint(e);
        }

        protected override Point ScrollToControl(Control activeControl)
        {
            // The base scrolling code asks this method for the position to scroll to. Returning
            // AutoScrollPosition means staying at the current position.
            return this.NoScrollToControl ? this.AutoScrollPosition : base.ScrollToControl(activeControl);
        }
        #endregion
    }
}
