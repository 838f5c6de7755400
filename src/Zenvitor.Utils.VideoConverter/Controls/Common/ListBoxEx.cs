/*
 * A ListBox with the same optional rounded background, side borders and hit-test pass-through as
 * the other extended controls, drawn in OnPaint before the base ListBox paints over it. The hiding
 * BackColor property holds the user's colour. OnPaint pushes either that colour or Color.Empty to
 * the real base background, and caches the last pushed value in _baseBackColor so the base setter
 * runs only when the wanted value changes. CreateParams sets the transparent extended style at
 * handle creation, and WndProc answers NCHITTEST with -1, both only outside design mode and while
 * ExStyleTransparent is true.
 */
namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Windows.Forms;

    using Zenvitor.Utils.VideoConverter.Controls.Utils;
    using Zenvitor.Utils.VideoConverter.Global;
    using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

    using CustomTypes;

    public class ListBoxEx : ListBox
    {
        #region " Constructor "

        public ListBoxEx()
        {
            this.InitializeComponent();
            this.Font = Fonts.Font12;
            this.DoubleBuffered = this.ResizeRedraw = true;
            this.SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            this.SetStyle(ControlStyles.Opaque, false);
            // Set after InitializeComponent, but the first paint always overwrites it, because
            // _baseBackColor starts null and so never equals the computed colour.
            base.BackColor = Color.Transparent;
        }

        #endregion

        #region " Properties "

        public bool ExStyleTransparent { get; set; }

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

        /// <summary>
        /// Holds the last colour written to base.BackColor. It is null until the first paint, which
        /// forces that first write.
        /// </summary>
        private Color? _baseBackColor;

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
                    // Read only when the window handle is created. Changing ExStyleTransparent
                    // afterwards affects hit testing in WndProc at once, but the extended style
                    // only after the handle is recreated.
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
            // 
            // ListBoxEx
            // 
            this.BackgroundImageLayout = ImageLayout.Center;
            this.BorderStyle = BorderStyle.FixedSingle;
            this.ItemHeight = 15;
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Size = new Size(120, 62);
            this.ResumeLayout(false);
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
            if ((m.Msg == (int)WindowsMessages.NCHITTEST) &&
                !this.DesignMode &&
                this.ExStyleTransparent)
            {
                // -1 is HTTRANSPARENT, so the mouse goes to whatever window lies beneath at that
                // point.
                m.Result = (IntPtr)(-1);
            }
        }

        public void PerformClick()
        {
            // Raises Click through OnClick with no mouse input and no change of selection.
            this.OnClick(EventArgs.Empty);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // Rounded corners need an empty base background so only the rounded fill is painted.
            // It is set once per change: Mono's ListBox repaints at once on each BackColor set
            // its getter does not echo (Color.Empty never is), which would recurse here.
            var backColor = this.CornerRadius.IsEmpty ? this.BackColor : Color.Empty;
            // A null cache differs from any colour. After that, only a real change triggers the
            // base setter, for example CornerRadius going from empty to set, which switches the
            // value to Color.Empty.
            if (this._baseBackColor != backColor)
                base.BackColor = (this._baseBackColor = backColor).Value;
            var rect = this.ClientRectangle;
            Graphics g = e.Graphics;
            if (!this.CornerRadius.IsEmpty)
            {
                // Smoothing and half-pixel offset are set only inside the branches that draw, so a
                // plain list leaves the Graphics settings untouched for base.OnPaint.
                g.SmoothingMode = SmoothingMode.AntiAlias;
                if (DpiEx.Scaled)
                {
                    g.PixelOffsetMode = PixelOffsetMode.Half;
                }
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
                // Each AnchorStyles flag in BorderSides draws one edge. For example, Left | Bottom
                // on a 120x62 box draws the lines at x = 0 and y = 61.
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
            // Called last, so the base ListBox painting lands on top of the rounded fill and
            // borders drawn above.
            base.OnPaint(e);
        }

        #endregion
    }

}
