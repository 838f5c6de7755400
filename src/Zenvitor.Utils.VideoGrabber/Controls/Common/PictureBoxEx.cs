/*
 * A picture box that keeps its background image at original size, gives the base a DPI-scaled
 * copy, and shows that background only while no Image is set. In the designer the base painting is
 * skipped: a yellow outline inset by PaddingExtra marks the bounds, with a cross when the control
 * is disabled. At runtime the base draws the picture. In both modes a rounded border over the
 * whole client area is drawn last when BorderColor is set and BorderThickness is positive.
 */
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoGrabber.Global;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoGrabber.Controls.Common
{
    public class PictureBoxEx : PictureBox
    {
        /// <summary>
        /// The unscaled image as last assigned; the base property holds only the scaled copy.
        /// </summary>
        private Image _backgroundImage;

        private IContainer components;

        public PictureBoxEx()
        {
            InitializeComponent();
            // PaddingExtra affects only the inset of the design-time outline.
            PaddingExtra = new Padding(1);
            Font = Fonts.Font12;
            DoubleBuffered = (ResizeRedraw = true);
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }

        [DefaultValue(typeof(Padding), "1,1,1,1")]
        [Bindable(true)]
        [Category("Appearance")]
        public Padding PaddingExtra { get; set; }

        [DefaultValue(typeof(ArcRadiusF), "0,0,0,0")]
        [Bindable(true)]
        [Category("Appearance")]
        public ArcRadiusF CornerRadius { get; set; }

        [DefaultValue(typeof(Color), "")]
        [Bindable(true)]
        [Category("Appearance")]
        public Color BorderColor { get; set; }

        [DefaultValue(0)]
        [Bindable(true)]
        [Category("Appearance")]
        public int BorderThickness { get; set; }

        public new Image BackgroundImage
        {
            get
            {
                return _backgroundImage;
            }
            set
            {
                _backgroundImage = value;
                // The scaled copy goes to the base even while an Image is currently shown.
                base.BackgroundImage = DpiEx.GetScaledImage(BackgroundImage, false);
            }
        }

        public new Image Image
        {
            get
            {
                return base.Image;
            }
            set
            {
                // A non-null Image clears the base background; setting Image back to null restores
                // a scaled copy of _backgroundImage.
                base.BackgroundImage = ((value == null) ? DpiEx.GetScaledImage(BackgroundImage, false) : null);
                base.Image = value;
            }
        }

        protected override void OnPaint(PaintEventArgs pe)
        {
            if (DesignMode)
            {
                Color yellow = Color.Yellow;
                Rectangle clientRectangle = ClientRectangle;
                // The outline is inset by PaddingExtra: a 100 by 50 client area with padding 1
                // gives a rectangle from (1,1) to (99,49).
                Rectangle rect = Rectangle.FromLTRB(checked(clientRectangle.Left + PaddingExtra.Left), checked(clientRectangle.Top + PaddingExtra.Top), checked(clientRectangle.Right - PaddingExtra.Right), checked(clientRectangle.Bottom - PaddingExtra.Bottom));
                Graphics graphics = pe.Graphics;
                graphics.SmoothingMode = SmoothingMode.AntiAlias;
                if (DpiEx.Scaled)
                {
                    graphics.PixelOffsetMode = PixelOffsetMode.Half;
                }
                // The placeholder is drawn only when no real border follows below, and a yellow
                // pen stands in for an empty BorderColor.
                if (BorderThickness <= 0)
                {
                    using (Pen borderPen = new Pen((!BorderColor.IsEmpty) ? BorderColor : yellow))
                    {
                        using (SolidBrush backgroundBrush = new SolidBrush(BackColor))
                        {
                            GraphicsExt.DrawRoundRectangle(graphics, new RoundRectangleArgs
                            {
                                Rectangle = rect,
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
                if (!Enabled)
                {
                    using (Pen pen = new Pen(yellow, DpiEx.GetScaledValue(1f, DpiEx.ScaleXY.X)))
                    {
                        // The two diagonals form an X across the inset area and end at Right - 1
                        // and Bottom - 1, so they stay inside it.
                        graphics.DrawLine(pen, new Point(rect.Left, rect.Top), checked(new Point(rect.Right - 1, rect.Bottom - 1)));
                        graphics.DrawLine(pen, new Point(rect.Left, checked(rect.Bottom - 1)), checked(new Point(rect.Right - 1, rect.Top)));
                    }
                }
            }
            else
            {
                base.OnPaint(pe);
            }
            // Runs in both modes after the picture or placeholder and covers the full client
            // rectangle rather than the padded one; the pen width is unscaled, and the scale
            // factors go to DrawRoundRectangle.
            if (!BorderColor.IsEmpty && BorderThickness > 0)
            {
                Rectangle clientRectangle = ClientRectangle;
                Graphics graphics = pe.Graphics;
                graphics.SmoothingMode = SmoothingMode.AntiAlias;
                if (DpiEx.Scaled)
                {
                    graphics.PixelOffsetMode = PixelOffsetMode.Half;
                }
                using (Pen borderPen = new Pen(BorderColor, BorderThickness))
                {
                    GraphicsExt.DrawRoundRectangle(graphics, new RoundRectangleArgs
                    {
                        Rectangle = clientRectangle,
                        CornerRadius = CornerRadius,
                        DrawBorder = true,
                        BorderPen = borderPen,
                        ScaleX = DpiEx.ScaleX,
                        ScaleY = DpiEx.ScaleY
                    });
                }
            }
        }

        /// <summary>
        /// Disposes the components container only when disposing is true and the container exists,
        /// then lets the base release its own resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// BeginInit and EndInit bracket the setup; here BackColor is the base PictureBox property,
        /// set to transparent.
        /// </summary>
        private void InitializeComponent()
        {
            ((ISupportInitialize)this).BeginInit();
            SuspendLayout();
            BackColor = Color.Transparent;
            Margin = new Padding(0);
            ((ISupportInitialize)this).EndInit();
            ResumeLayout(false);
        }
    }
}
