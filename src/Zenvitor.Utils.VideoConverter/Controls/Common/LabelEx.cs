/*
 * Draws a Label entirely in its own OnPaint instead of the base painting, and adds an optional
 * rounded background and border, straight borders on chosen sides, and a mode where mouse hit
 * tests pass through to what lies beneath. Because base.OnPaint is never called, the paint path
 * reaches into the base Label through reflection handles cached once in static fields: it calls
 * the non-public Animate and CreateStringFormat methods and writes the non-public showToolTip
 * field. The hiding BackColor property only stores the colour the user picks. On each paint it is
 * copied to the real base background when there is no corner radius, and otherwise it is used as
 * the rounded fill.
 */
namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    using System;
    using System.Windows.Forms;
    using Zenvitor.Utils.VideoConverter.Global;
    using System.Drawing;
    using CustomTypes;
    using System.Reflection;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Drawing.Drawing2D;
    using System.Drawing.Imaging;
    using System.Drawing.Text;
    using System.Security.Permissions;
    using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
    using Zenvitor.Utils.VideoConverter.Controls.Utils;

    public class LabelEx : System.Windows.Forms.Label
    {

        #region " Attributes "

        /// <summary>
        /// Looked up once for the type. The empty Type array selects the parameterless Animate
        /// overload, which OnPaint invokes on every paint so animated images keep running without
        /// the base OnPaint.
        /// </summary>
        private static readonly MethodInfo InfoAnimate = typeof(System.Windows.Forms.Label).GetMethod("Animate", BindingFlags.NonPublic | BindingFlags.Instance, null, new Type[0], new ParameterModifier[0]);

        private static readonly MethodInfo InfoCreateStringFormat = typeof(System.Windows.Forms.Label).GetMethod("CreateStringFormat", BindingFlags.NonPublic | BindingFlags.Instance);

        /// <summary>
        /// This private Label field can be null where the running framework lacks it, so each write
        /// in OnPaint uses ?. and is then skipped.
        /// </summary>
        private static readonly FieldInfo InfoShowToolTip = typeof(System.Windows.Forms.Label).GetField("showToolTip", BindingFlags.NonPublic | BindingFlags.Instance);

        #endregion

        #region " Constructor "

        public LabelEx()
        {
            // This is only a starting value, because OnPaint reassigns the base background from
            // the hiding BackColor on every paint.
            base.BackColor = Color.Transparent;
            InitializeComponent();
            base.Font = Fonts.Font12;
            // With ResizeRedraw every resize repaints the whole control. The right and bottom
            // border lines depend on the current size, so without it old lines would stay on
            // screen.
            base.DoubleBuffered = ResizeRedraw = true;
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }

        #endregion

        #region " Properties "

        /// <summary>
        /// When true and not in design mode, the window gets the Transparent extended style and
        /// WndProc answers hit tests with -1, so mouse input goes to the window beneath.
        /// </summary>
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

        /// <summary>
        /// Hides Control.BackColor and only stores the chosen colour. OnPaint decides whether it
        /// becomes the real base background (square corners) or the brush for the rounded fill.
        /// </summary>
        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(Color), "Transparent")]
        public Color BackColor { get; set; }

        /// <summary>
        /// Redeclared only to attach designer attributes. DefaultValue(true) matches the value
        /// InitializeComponent assigns.
        /// </summary>
        [Category("Behavior")]
        [Bindable(true)]
        [DefaultValue(true)]
        public new bool UseCompatibleTextRendering
        {
            get
            {
                return base.UseCompatibleTextRendering;
            }
            set
            {
                base.UseCompatibleTextRendering = value;
            }
        }

        public Cursor CursorDefault { get; set; }

        protected override Cursor DefaultCursor
        {
            get
            {
                return CursorDefault ?? base.DefaultCursor;
            }
        }

        protected override bool ShowFocusCues
        {
            get
            {
                return false;
            }
        }

        protected override CreateParams CreateParams
        {
            get
            {
                var createparams = base.CreateParams;

                createparams.Style |= Convert.ToInt32(CreateParamStyle.ClipSiblings | CreateParamStyle.ClipChildren);

                // CreateParams is read when the handle is created, so changing ExStyleTransparent
                // later changes the extended style only after the handle is recreated. In design
                // mode the flag is never added.
                if (!DesignMode)
                {
                    createparams.ExStyle |= (int)(ExStyleTransparent ? CreateParamExStyle.Transparent : 0);
                }
                return createparams;
            }
        }

        #endregion

        #region " Methods "

        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.BackColor = System.Drawing.Color.Transparent;
            // 
            // LabelEx
            // 
            this.BackgroundImageLayout = ImageLayout.Center;
            this.FlatStyle = FlatStyle.Flat;
            this.Margin = new System.Windows.Forms.Padding(0);
            this.UseCompatibleTextRendering = true;
            this.ResumeLayout(false);

        }

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            // Update paints the invalidated area at once instead of waiting for the next queued
            // paint, so new text appears before the caller continues.
            Update();
        }

        protected override void WndProc(ref Message m)
        {
            // Base processing runs first, then its result is overwritten with -1 (HTTRANSPARENT).
            // Windows then treats the point as belonging to a window underneath in the same
            // thread.
            base.WndProc(ref m);
            if (m.Msg == (int)WindowsMessages.NCHITTEST &&
                !DesignMode &&
                (ExStyleTransparent))
            {
                m.Result = (IntPtr)(-1);
            }
        }

        public void PerformClick()
        {
            this.OnClick(EventArgs.Empty);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // With square corners the base background mirrors BackColor. With a radius set it
            // becomes Color.Empty, so the colour shows only inside the rounded fill drawn below.
            base.BackColor = this.CornerRadius.IsEmpty ? this.BackColor : Color.Empty;
            var rectClient = this.ClientRectangle;
            // Stands in for the animation step of the skipped base OnPaint. UpdateFrames then
            // advances the current frame of an animated Image.
            RuntimeExt.Invoke(InfoAnimate, this, new object[0]);
            ImageAnimator.UpdateFrames(this.Image);
            var r = LayoutUtils.DeflateRect(rectClient, this.Padding);
            var img = this.Image;
            if (img != null)
            {
                // RtlTranslateAlignment mirrors ImageAlign for right-to-left layout. The drawing
                // order is image first, then the border or rounded shape, then the text, so each
                // later layer covers the one before it.
                this.DrawImage(e.Graphics, img, r, this.RtlTranslateAlignment(this.ImageAlign));
            }
            if (this.AutoEllipsis)
            {
                Size preferredSize = this.GetPreferredSize(new Size(rectClient.Width, rectClient.Height));
                // The tooltip is turned on only when the text needs more room than the client
                // area. For example, a preferred size of 120x20 in a 100x20 label sets it true
                // because 100 < 120.
                InfoShowToolTip?.SetValue(this, (rectClient.Width < preferredSize.Width) || (rectClient.Height < preferredSize.Height));
            }
            else
            {
                InfoShowToolTip?.SetValue(this, false);
            }
            var rect = rectClient;
            Graphics g = e.Graphics;
            g.SmoothingMode = SmoothingMode.AntiAlias;
            if (DpiEx.Scaled)
            {
                g.PixelOffsetMode = PixelOffsetMode.Half;
            }
            if (!this.CornerRadius.IsEmpty)
            {
                // A BorderThickness of 0 or less gives a 1-pixel pen that is not DPI-scaled here;
                // the scale factors go to DrawRoundRectangle instead. An empty colour turns off
                // the fill or the border through the IsEmpty flags.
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
                // Lines sit on the last pixel column or row: for a 100x40 client area the right
                // line is at x = 99 and the bottom line at y = 39. The pen width is
                // BorderThickness (or 1) passed through DpiEx.GetScaledValue with the horizontal
                // scale.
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
            // Reuses the format built by the base Label. If reflection yields no StringFormat, the
            // as cast gives null and using skips disposal.
            using (var format = RuntimeExt.Invoke(InfoCreateStringFormat, this, new object[0]) as StringFormat)
            {
                // Disabled text keeps the RGB of ForeColor but uses alpha 128, about half opaque.
                using (var brush = new SolidBrush(Color.FromArgb(this.Enabled ? 255 : 128, this.ForeColor)))
                {
                    // Fonts above 12 points switch to AntiAliasGridFit for this one call and then
                    // restore the previous hint. Exactly 12 points takes the else branch and keeps
                    // the current hint.
                    if (this.Font.SizeInPoints > 12)
                    {
                        var renderingHint = g.TextRenderingHint;
                        g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit;
                        g.DrawString(this.Text, this.Font, brush, r, format);
                        g.TextRenderingHint = renderingHint;
                    }
                    else
                    {
                        g.DrawString(this.Text, this.Font, brush, r, format);
                    }
                }
            }
        }

        #endregion
    }
}
