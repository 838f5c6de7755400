/*
 * A list box that paints its own border and background. When CornerRadius is set it draws a
 * rounded fill and border through GraphicsExt.DrawRoundRectangle; otherwise it draws straight
 * lines on the BorderSides edges. The public BackColor hides the base one and reaches the base
 * only for square corners. ExStyleTransparent changes both the created window style and the reply
 * to one window message, but only outside the designer.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoGrabber.Global;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoGrabber.Controls.Common
{
    public class ListBoxEx : ListBox
    {
        /// <summary>
        /// InitializeComponent runs first, then the base back color is forced to transparent, which
        /// the SupportsTransparentBackColor style set just before permits.
        /// </summary>
        public ListBoxEx()
        {
            InitializeComponent();
            Font = Fonts.Font12;
            DoubleBuffered = ResizeRedraw = true;
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
            base.BackColor = Color.Transparent;
        }

        public bool ExStyleTransparent { get; set; }

        public AnchorStyles BorderSides { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(Color), "")]
        public Color BorderColor { get; set; }

        [DefaultValue(typeof(ArcRadiusF), "0,0,0,0")]
        [Bindable(true)]
        [Category("Appearance")]
        public ArcRadiusF CornerRadius { get; set; }

        [DefaultValue(0)]
        [Category("Appearance")]
        [Bindable(true)]
        public int BorderThickness { get; set; }

        [Category("Appearance")]
        [DefaultValue(typeof(Color), "Transparent")]
        [Bindable(true)]
        public new Color BackColor { get; set; }

        public Cursor CursorDefault { get; set; }

        /// <summary>
        /// Uses CursorDefault when one is assigned, else the base default cursor.
        /// </summary>
        protected override Cursor DefaultCursor => CursorDefault ?? base.DefaultCursor;

        protected override bool ShowFocusCues => false;

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams createParams = base.CreateParams;
                // This fixed style mask is added at every handle creation, in the designer as
                // well.
                createParams.Style |= 100663296;
                if (!DesignMode)
                {
                    // The extended flag is added only at runtime and only when ExStyleTransparent
                    // is true.
                    createParams.ExStyle |= checked(ExStyleTransparent ? 32 : 0);
                }
                return createParams;
            }
        }

        private void InitializeComponent()
        {
            SuspendLayout();
            BackgroundImageLayout = ImageLayout.Center;
            BorderStyle = BorderStyle.FixedSingle;
            ItemHeight = 15;
            Margin = new Padding(0);
            Size = new Size(120, 62);
            ResumeLayout(false);
        }

        protected override void WndProc(ref Message m)
        {
            // The base handles the message first, and only then is its result replaced by -1 for
            // message 132, at runtime with ExStyleTransparent set.
            base.WndProc(ref m);
            if (m.Msg == 132 && !DesignMode && ExStyleTransparent)
            {
                m.Result = new IntPtr(-1);
            }
        }

        public void PerformClick()
        {
            OnClick(EventArgs.Empty);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // With a radius the base gets Color.Empty, so the rectangular base fill does not cover
            // the rounded corners; the fill comes from the brush below instead.
            base.BackColor = (CornerRadius.IsEmpty ? BackColor : Color.Empty);
            Rectangle clientRectangle = ClientRectangle;
            Graphics graphics = e.Graphics;
            if (!CornerRadius.IsEmpty)
            {
                graphics.SmoothingMode = SmoothingMode.AntiAlias;
                if (DpiEx.Scaled)
                {
                    graphics.PixelOffsetMode = PixelOffsetMode.Half;
                }
                // A thickness of 0 or less falls back to 1; the width is not scaled here, since
                // ScaleX and ScaleY are handed to DrawRoundRectangle.
                using (Pen borderPen = new Pen(BorderColor, (BorderThickness > 0) ? BorderThickness : 1))
                {
                    using (SolidBrush backgroundBrush = new SolidBrush(BackColor))
                    {
                        // An empty BackColor or BorderColor switches that part off, so only the
                        // non-empty parts are painted.
                        GraphicsExt.DrawRoundRectangle(graphics, new RoundRectangleArgs
                        {
                            Rectangle = clientRectangle,
                            CornerRadius = CornerRadius,
                            DrawBackground = !backgroundBrush.Color.IsEmpty,
                            BackgroundBrush = backgroundBrush,
                            DrawBorder = !borderPen.Color.IsEmpty,
                            BorderPen = borderPen,
                            ScaleX = DpiEx.ScaleX,
                            ScaleY = DpiEx.ScaleY
                        });
                    }
                }
            }
            else if (!BorderColor.IsEmpty && BorderSides != 0)
            {
                graphics.SmoothingMode = SmoothingMode.AntiAlias;
                // Unlike the rounded path, the pen width is scaled here by the X factor; for
                // example, thickness 0 becomes 1 before scaling.
                using (Pen pen = new Pen(BorderColor, DpiEx.GetScaledValue((BorderThickness > 0)
                    ? (float)BorderThickness
                    : 1f, DpiEx.ScaleXY.X)))
                {
                    if ((BorderSides & AnchorStyles.Left) == AnchorStyles.Left)
                    {
                        graphics.DrawLine(pen, new Point(0, 0), new Point(0, checked(clientRectangle.Bottom - 1)));
                    }
                    if ((BorderSides & AnchorStyles.Right) == AnchorStyles.Right)
                    {
                        // Right and Bottom lie just past the client area, so subtracting 1 puts
                        // the line on the last visible column: a width of 120 draws at x 119.
                        graphics.DrawLine(pen, new Point(checked(clientRectangle.Right - 1), 0), new Point(checked(clientRectangle.Right - 1), checked(clientRectangle.Bottom - 1)));
                    }
                    if ((BorderSides & AnchorStyles.Top) == AnchorStyles.Top)
                    {
                        graphics.DrawLine(pen, new Point(0, 0), new Point(checked(clientRectangle.Right - 1), 0));
                    }
                    if ((BorderSides & AnchorStyles.Bottom) == AnchorStyles.Bottom)
                    {
                        graphics.DrawLine(pen, new Point(0, checked(clientRectangle.Bottom - 1)), new Point(checked(clientRectangle.Right - 1), checked(clientRectangle.Bottom - 1)));
                    }
                }
            }
            // The base painting runs after the custom border and fill.
            base.OnPaint(e);
        }
    }
}
