/*
 * A panel painted the same way as ListBoxEx: a rounded fill and border when CornerRadius is set,
 * otherwise plain lines on the BorderSides edges, with the hidden BackColor passed to the base
 * only for square corners. ExStyleTransparent adds an extended window style at runtime and
 * rewrites the reply to one window message. NoScrollToControl stops the panel from scrolling to a
 * child that gains focus.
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
    public class PanelEx : Panel
    {
        /// <summary>
        /// The base color is made transparent before InitializeComponent, which then sets the
        /// hidden BackColor property, not the base one, to transparent as well.
        /// </summary>
        public PanelEx()
        {
            base.BackColor = Color.Transparent;
            InitializeComponent();
            Font = Fonts.Font12;
            DoubleBuffered = ResizeRedraw = true;
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }

        public bool ExStyleTransparent { get; set; }

        [DefaultValue(false)]
        [Category("Behavior")]
        public bool NoScrollToControl { get; set; }

        public AnchorStyles BorderSides { get; set; }

        [DefaultValue(typeof(Color), "")]
        [Bindable(true)]
        [Category("Appearance")]
        public Color BorderColor { get; set; }

        [DefaultValue(typeof(ArcRadiusF), "0,0,0,0")]
        [Category("Appearance")]
        [Bindable(true)]
        public ArcRadiusF CornerRadius { get; set; }

        [Category("Appearance")]
        [DefaultValue(0)]
        [Bindable(true)]
        public int BorderThickness { get; set; }

        [DefaultValue(typeof(Color), "Transparent")]
        [Bindable(true)]
        [Category("Appearance")]
        public new Color BackColor { get; set; }

        public Cursor CursorDefault { get; set; }

        /// <summary>
        /// Returns CursorDefault when set, otherwise the base default cursor.
        /// </summary>
        protected override Cursor DefaultCursor => CursorDefault ?? base.DefaultCursor;

        protected override bool ShowFocusCues => false;

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams createParams = base.CreateParams;
                createParams.Style |= 100663296;
                if (!DesignMode)
                {
                    // The flag is added only at runtime when ExStyleTransparent is true; in the
                    // designer the base extended style is kept unchanged.
                    createParams.ExStyle |= checked(ExStyleTransparent ? 32 : 0);
                }
                return createParams;
            }
        }

        private void InitializeComponent()
        {
            SuspendLayout();
            BackColor = Color.Transparent;
            BackgroundImageLayout = ImageLayout.Center;
            ForeColor = Color.Transparent;
            Margin = new Padding(0);
            ResumeLayout(false);
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
            // Unlike ListBoxEx, there is no DesignMode check, so the reply to message 132 becomes
            // -1 in the designer too whenever ExStyleTransparent is true.
            if (m.Msg == 132 && ExStyleTransparent)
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
            // A non-empty radius leaves the base color empty so that only the rounded fill below
            // is visible.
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
                // Width falls back to 1 for a thickness of 0 or less and stays unscaled; DPI
                // scaling is applied inside DrawRoundRectangle through ScaleX and ScaleY.
                using (Pen borderPen = new Pen(BorderColor, (BorderThickness > 0) ? BorderThickness : 1))
                {
                    using (SolidBrush backgroundBrush = new SolidBrush(BackColor))
                    {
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
            else if (!BorderColor.IsEmpty && BorderSides != AnchorStyles.None)
            {
                graphics.SmoothingMode = SmoothingMode.AntiAlias;
                // Here the width itself is scaled with the X factor before the straight lines are
                // drawn.
                using (Pen pen = new Pen(BorderColor, DpiEx.GetScaledValue((BorderThickness > 0)
                    ? (float)BorderThickness
                    : 1f, DpiEx.ScaleXY.X)))
                {
                    // Each side flag is tested separately, so any combination of edges can be
                    // drawn.
                    if ((BorderSides & AnchorStyles.Left) == AnchorStyles.Left)
                    {
                        graphics.DrawLine(pen, new Point(0, 0), new Point(0, checked(clientRectangle.Bottom - 1)));
                    }
                    if ((BorderSides & AnchorStyles.Right) == AnchorStyles.Right)
                    {
                        // Lines sit at Right - 1 and Bottom - 1 because those edges are exclusive;
                        // a panel 200 wide gets its right line at x 199.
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
            // The base painting runs last, after the custom drawing.
            base.OnPaint(e);
        }

        /// <summary>
        /// When NoScrollToControl is true, the current AutoScrollPosition is returned, so focusing
        /// a child leaves the scroll offset unchanged; otherwise the base computes a position that
        /// brings the child into view.
        /// </summary>
        protected override Point ScrollToControl(Control activeControl)
        {
            if (!NoScrollToControl)
            {
                return base.ScrollToControl(activeControl);
            }
            return AutoScrollPosition;
        }
    }
}
