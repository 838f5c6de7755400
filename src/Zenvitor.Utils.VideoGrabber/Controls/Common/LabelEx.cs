/*
 * Extends Label with owner-drawn painting: a rounded background and border, border lines on chosen
 * sides, and text drawn with GDI+ DrawString. Through reflection it calls Label's private Animate,
 * CreateStringFormat and showToolTip, so image animation, string layout and the auto-ellipsis
 * tooltip keep Label's own behavior while OnPaint does the drawing. With ExStyleTransparent set at
 * runtime, the window gets an extra extended style and its hit-test result is replaced after base
 * processing.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Reflection;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoGrabber.Controls.Utils;
using Zenvitor.Utils.VideoGrabber.Global;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoGrabber.Controls.Common
{
    public class LabelEx : Label
    {
        #region Fields

        /// <summary>
        /// Reflection handles to Label's non-public members, looked up once per type and used by
        /// OnPaint.
        /// </summary>
        private static readonly MethodInfo InfoAnimate = typeof (Label).GetMethod("Animate",
            BindingFlags.Instance | BindingFlags.NonPublic, null, new Type[0], new ParameterModifier[0]);

        private static readonly MethodInfo InfoCreateStringFormat = typeof (Label).GetMethod("CreateStringFormat",
            BindingFlags.Instance | BindingFlags.NonPublic);

        private static readonly FieldInfo InfoShowToolTip = typeof (Label).GetField("showToolTip",
            BindingFlags.Instance | BindingFlags.NonPublic);

        #endregion

        #region Constructor

        public LabelEx()
        {
            // The base back color is set to transparent before InitializeComponent.
            // SupportsTransparentBackColor makes that value allowed, and turning Opaque off keeps
            // the parent drawn behind the label.
            base.BackColor = Color.Transparent;
            InitializeComponent();
            // The font is set after InitializeComponent, so Fonts.Font12 is the starting font.
            base.Font = Fonts.Font12;
            DoubleBuffered = ResizeRedraw = true;
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }

        /// <summary>
        /// Read by CreateParams and WndProc, and only outside design mode. The extended-style part
        /// is applied when the window handle is created.
        /// </summary>
        public bool ExStyleTransparent { get; set; }

        /// <summary>
        /// The sides that get a straight border line when CornerRadius is empty and BorderColor is
        /// set.
        /// </summary>
        public AnchorStyles BorderSides { get; set; }

        #region Properties

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof (Color), "")]
        public Color BorderColor { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof (ArcRadiusF), "0,0,0,0")]
        public ArcRadiusF CornerRadius { get; set; }

        [Bindable(true)]
        [Category("Appearance")]
        [DefaultValue(0)]
        public int BorderThickness { get; set; }

        /// <summary>
        /// Hides Control.BackColor. OnPaint copies this value to the base only when CornerRadius is
        /// empty; otherwise it paints the color itself inside the rounded shape.
        /// </summary>
        [DefaultValue(typeof (Color), "Transparent")]
        [Bindable(true)]
        [Category("Appearance")]
        public new Color BackColor { get; set; }

        [Category("Behavior")]
        [DefaultValue(true)]
        [Bindable(true)]
        public new bool UseCompatibleTextRendering
        {
            get { return base.UseCompatibleTextRendering; }
            set { base.UseCompatibleTextRendering = value; }
        }

        public Cursor CursorDefault { get; set; }

        protected override Cursor DefaultCursor
        {
            // CursorDefault, when set, replaces the cursor the control shows by default.
            get { return CursorDefault ?? base.DefaultCursor; }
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
                // The extra window style bits are always added; the extended style bit is added
                // only at runtime when ExStyleTransparent is true.
                cp.Style |= 0x6000000;
                if (!DesignMode)
                {
                    cp.ExStyle |= (int) (ExStyleTransparent ? 0x20 : 0);
                }
                return cp;
            }
        }

        #endregion

        #endregion

        #region Designer

        private void InitializeComponent()
        {
            SuspendLayout();
            BackColor = Color.Transparent;
            BackgroundImageLayout = ImageLayout.Center;
            FlatStyle = FlatStyle.Flat;
            Margin = new Padding(0);
            UseCompatibleTextRendering = true;
            ResumeLayout(false);
        }

        #endregion

        #region Override

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            // Update forces any pending paint to run at once, so the new text shows without
            // waiting for the message queue.
            Update();
        }

        protected override void WndProc(ref Message m)
        {
            // The base handles the message first, and its result is then overwritten for message
            // 0x84 at runtime when ExStyleTransparent is set.
            base.WndProc(ref m);
            if (m.Msg == 0x84)
            {
                if (!DesignMode && ExStyleTransparent)
                {
                    m.Result = (IntPtr) (-1);
                }
            }
        }

        #endregion

        #region Public

        /// <summary>
        /// Raises Click through OnClick with empty event args.
        /// </summary>
        public new void PerformClick()
        {
            OnClick(EventArgs.Empty);
        }

        #endregion

        #region Event Handler

        protected override void OnPaint(PaintEventArgs e)
        {
            // With rounded corners the base back color is cleared, so the rounded fill drawn below
            // is the only background. Otherwise the base back color takes the plain BackColor.
            base.BackColor = CornerRadius.IsEmpty ? BackColor : Color.Empty;
            var clientRectangle = ClientRectangle;
            // Calls Label's private Animate, then advances the image frames so an animated image
            // shows its current frame.
            RuntimeExt.Invoke(InfoAnimate, this, new object[0]);
            ImageAnimator.UpdateFrames(Image);
            // The image and the text are both laid out in the client area minus Padding.
            var contentArea = LayoutUtils.DeflateRect(clientRectangle, Padding);
            var image = Image;
            if (image != null)
            {
                DrawImage(e.Graphics, image, contentArea,
                    RtlTranslateAlignment(ImageAlign));
            }
            // The tooltip flag is set when the preferred size for the current client size is
            // larger in either dimension; for example, a 100x20 label whose text wants 140x20
            // shows the tooltip.
            if (AutoEllipsis)
            {
                var size = GetPreferredSize(new Size(clientRectangle.Width, clientRectangle.Height));
                InfoShowToolTip.SetValue(this, clientRectangle.Width < size.Width || clientRectangle.Height < size.Height);
            }
            else
            {
                InfoShowToolTip.SetValue(this, false);
            }
            var rect = clientRectangle;
            var g = e.Graphics;
            g.SmoothingMode = SmoothingMode.AntiAlias;
            if (DpiEx.Scaled)
            {
                g.PixelOffsetMode = PixelOffsetMode.Half;
            }
            // A rounded shape takes priority over BorderSides. Its pen width is BorderThickness,
            // or 1 when that is not positive, and the fill and the outline are each skipped when
            // their color is empty.
            if (!CornerRadius.IsEmpty)
            {
                using (var pen = new Pen(BorderColor, BorderThickness > 0 ? BorderThickness : 1f))
                using (var brush = new SolidBrush(BackColor))
                {
                    g.DrawRoundRectangle(new RoundRectangleArgs
                    {
                        Rectangle = rect,
                        CornerRadius = CornerRadius,
                        DrawBackground = !brush.Color.IsEmpty,
                        BackgroundBrush = brush,
                        DrawBorder = !pen.Color.IsEmpty,
                        BorderPen = pen,
                        ScaleX = DpiEx.ScaleX,
                        ScaleY = DpiEx.ScaleY
                    });
                }
            }
            else if (!BorderColor.IsEmpty && BorderSides != AnchorStyles.None)
            {
                // Side lines use a DPI-scaled width and sit on the last pixel column or row (Right
                // - 1, Bottom - 1) so they stay inside the client area.
                using (var pen =
                    new Pen(BorderColor,
                        DpiEx.GetScaledValue(BorderThickness > 0 ? BorderThickness : 1f, DpiEx.ScaleXY.X)))
                {
                    if ((BorderSides & AnchorStyles.Left) == AnchorStyles.Left)
                    {
                        g.DrawLine(pen, new Point(0, 0), new Point(0, rect.Bottom - 1));
                    }
                    if ((BorderSides & AnchorStyles.Right) == AnchorStyles.Right)
                    {
                        g.DrawLine(pen, new Point(rect.Right - 1, 0),
                            new Point(rect.Right - 1, rect.Bottom - 1));
                    }
                    if ((BorderSides & AnchorStyles.Top) == AnchorStyles.Top)
                    {
                        g.DrawLine(pen, new Point(0, 0), new Point(rect.Right - 1, 0));
                    }
                    if ((BorderSides & AnchorStyles.Bottom) == AnchorStyles.Bottom)
                    {
                        g.DrawLine(pen, new Point(0, rect.Bottom - 1), new Point(rect.Right - 1, rect.Bottom - 1));
                    }
                }
            }
            // The StringFormat comes from Label's private CreateStringFormat, so alignment and
            // trimming follow Label's settings; disabled text is drawn at alpha 128.
            using (var strFormat = RuntimeExt.Invoke(InfoCreateStringFormat, this, new object[0]) as StringFormat)
            using (Brush brush2 = new SolidBrush(Color.FromArgb(Enabled ? 255 : 128, ForeColor)))
            {
                // Fonts larger than 12 points are drawn with AntiAliasGridFit, and the previous
                // hint is restored afterwards.
                if (Font.SizeInPoints > 12)
                {
                    var textRenderingHint = g.TextRenderingHint;
                    g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit;
                    g.DrawString(Text, Font, brush2, contentArea, strFormat);
                    g.TextRenderingHint = textRenderingHint;
                }
                else
                {
                    g.DrawString(Text, Font, brush2, contentArea, strFormat);
                }
            }
        }

        #endregion
    }
}
