/*
 * Paints a background image over a shadow form's outer rectangle with adjustable alpha. The image
 * is either stretched whole or drawn as a nine-slice frame whose edge sizes come from Thickness.
 * The constructors hand the owner form to ShadowFormBase and set FixedBounds before the designer
 * setup runs. Background, Thickness and Transparency are plain properties set by the caller, and
 * PerformPaint reads all three each time it draws.
 */
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoConverter.Controls.Forms.NoActive
{
    public class TriangleBackground : ShadowFormBase
    {
        private IContainer components;

        #region Constructors

        public TriangleBackground() :
            this(null)
        {
        }

        public TriangleBackground(Form ownerForm, bool ownerShown = false) : base(ownerForm, ownerShown)
        {
            FixedBounds = true;
            InitializeComponent();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Source image. It passes through GetScaledImage before drawing, and a null result paints
        /// nothing.
        /// </summary>
        public Image Background { get; set; }

        /// <summary>
        /// Edge sizes in pixels. They are applied both to the source image and to the screen
        /// rectangle, so corners keep their pixel size while the edge strips stretch.
        /// </summary>
        public Padding Thickness { get; set; }

        /// <summary>
        /// Alpha multiplier, clamped to 0..1 when painting. For example, 0.8 draws each pixel at 80
        /// percent of its own alpha.
        /// </summary>
        public double Transparency { get; set; }

        #endregion

        #region Overridden Methods

        protected override void PerformPaint(Graphics g, RectangleF rcOuter, RectangleF rcInner, float scaleX = 1, float scaleY = 1)
        {
            var background = Background.GetScaledImage();
            if (background != null)
            {
                using (var attributes = new ImageAttributes())
                {
                    // Identity color matrix except the fourth diagonal entry, which scales only
                    // the alpha channel.
                    attributes.SetColorMatrix(new ColorMatrix(new[]
                    {
                        new[] {1f, 0, 0, 0, 0},
                        new[] {0f, 1f, 0, 0, 0},
                        new[] {0f, 0, 1f, 0, 0},
                        new[] {0f, 0, 0, (float) Transparency.Clamp(0, 1), 0},
                        new[] {0f, 0, 0, 0, 1f}
                    }), ColorMatrixFlag.Default, ColorAdjustType.Bitmap);

                    g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                    // With every side zero or negative, the whole image is stretched over rcOuter.
                    // If any side is positive, eight slices are drawn and the center slice is left
                    // unpainted. Example: a 40x60 image with Thickness 12,10,12,20 on a 100x200
                    // rectangle copies the 12x10 top-left corner unchanged. It stretches the
                    // 16-pixel-wide top strip (40-24) to 76 (100-24) and the 30-pixel-high side
                    // strips (60-30) to 170 (200-30).
                    if (Thickness.Left <= 0 && Thickness.Top <= 0 && Thickness.Right <= 0 && Thickness.Bottom <= 0)
                    {
                        // The source rectangle is the whole image, in pixels.
                        g.DrawImage(background, rcOuter, 0, 0, background.Width, background.Height,
                            GraphicsUnit.Pixel,
                            attributes);
                    }
                    else
                    {
                        //左上角
                        g.DrawImage(background, new RectangleF(rcOuter.Left, rcOuter.Top, Thickness.Left, Thickness.Top), 0, 0, Thickness.Left, Thickness.Top,
                            GraphicsUnit.Pixel, attributes);
                        //上部
                        g.DrawImage(background,
                            new RectangleF(rcOuter.Left + Thickness.Left, rcOuter.Top, rcOuter.Width - Thickness.Horizontal, Thickness.Top),
                            Thickness.Left, 0,
                            background.Width - Thickness.Horizontal, Thickness.Top,
                            GraphicsUnit.Pixel, attributes);
                        //右上角
                        g.DrawImage(background, new RectangleF(rcOuter.Right - Thickness.Right, rcOuter.Top, Thickness.Right, Thickness.Top),
                            background.Width - Thickness.Right, 0, Thickness.Right, Thickness.Top,
                            GraphicsUnit.Pixel, attributes);

                        //左部
                        g.DrawImage(background,
                            new RectangleF(rcOuter.Left, rcOuter.Top + Thickness.Top, Thickness.Left, rcOuter.Height - Thickness.Vertical), 0, Thickness.Top,
                            Thickness.Left,
                            background.Height - Thickness.Vertical, GraphicsUnit.Pixel, attributes);
                        //右部
                        g.DrawImage(background,
                            new RectangleF(rcOuter.Right - Thickness.Right, rcOuter.Top + Thickness.Top, Thickness.Right, rcOuter.Height - Thickness.Vertical), 
                            background.Width - Thickness.Right, Thickness.Top, Thickness.Right,
                            background.Height - Thickness.Vertical, GraphicsUnit.Pixel, attributes);

                        //左下角
                        g.DrawImage(background, new RectangleF(rcOuter.Left, rcOuter.Bottom - Thickness.Bottom, Thickness.Left, Thickness.Bottom), 0,
                            background.Height - Thickness.Bottom,
                            Thickness.Left, Thickness.Bottom,
                            GraphicsUnit.Pixel, attributes);
                        //底部
                        g.DrawImage(background,
                            new RectangleF(rcOuter.Left + Thickness.Left, rcOuter.Bottom - Thickness.Bottom, rcOuter.Width - Thickness.Horizontal, Thickness.Bottom),
                            Thickness.Left, background.Height - Thickness.Bottom,
                            background.Width - Thickness.Horizontal, Thickness.Bottom,
                            GraphicsUnit.Pixel, attributes);
                        //右下角
                        g.DrawImage(background, new RectangleF(rcOuter.Right - Thickness.Right, rcOuter.Bottom - Thickness.Bottom, Thickness.Right, Thickness.Bottom),
                            background.Width - Thickness.Right, background.Height - Thickness.Bottom,
                            Thickness.Right, Thickness.Bottom,
                            GraphicsUnit.Pixel, attributes);
                    }
                }
            }
        }

        #endregion

        /// <summary>
        /// Releases the designer components before the base form cleans up.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer setup: a 300x300 client area on a 192 DPI scaling base, with the inherited
        /// shadow given zero thickness and an empty color.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // TriangleBackground
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            this.ClientSize = new System.Drawing.Size(300, 300);
            this.Margin = new System.Windows.Forms.Padding(6);
            this.Name = "TriangleBackground";
            this.ShadowColor = System.Drawing.Color.Empty;
            this.ShadowThickness = 0;
            this.ResumeLayout(false);
        }
    }
}
