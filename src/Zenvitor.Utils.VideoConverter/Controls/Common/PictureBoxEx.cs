/*
 * A PictureBox that keeps an unscaled background image and shows a scaled copy only while no
 * foreground Image is set, and that draws a rounded border over the picture. In the designer it
 * skips the base painting, outlines the area inside PaddingExtra, and crosses it out when the
 * control is disabled. PictureBoxExFFMpeg derives from it and wraps every bounds change in a lock
 * on a shared object.
 */
namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    using Zenvitor.Media.FFMpeg;
    using Zenvitor.Utils.VideoConverter.Controls.Utils;
    using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

    using Padding = System.Windows.Forms.Padding;
    using Zenvitor.Utils.VideoConverter.Global;
    using Zenvitor.CustomTypes;
    using System.Drawing.Drawing2D;

    /// <summary>
    /// 自定义带空值检测的PictureBox
    /// </summary>
    public class PictureBoxEx : PictureBox
    {
        #region " Commons "

        #region " Constructor "

        public PictureBoxEx()
        {
            InitializeComponent();
            // PaddingExtra is read only by the design-mode drawing in OnPaint; the runtime border
            // ignores it.
            PaddingExtra = new Padding(1);
            Font = Fonts.Font12;
            DoubleBuffered = ResizeRedraw = true;
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }


        #endregion

        #region " Properties "

        private System.ComponentModel.IContainer components;

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(Padding), "1,1,1,1")]
        public Padding PaddingExtra { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(ArcRadiusF), "0,0,0,0")]
        public ArcRadiusF CornerRadius { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(Color), "")]
        public Color BorderColor { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(0)]
        public int BorderThickness { get; set; }

        /// <summary>
        /// The image exactly as the caller supplied it. The base property only ever receives the
        /// GetScaledImage(false) result.
        /// </summary>
        private Image _backgroundImage;

        public new Image BackgroundImage
        {
            get
            {
                return _backgroundImage;
            }
            set
            {
                _backgroundImage = value;
                // The getter returns the unscaled original, so reading BackgroundImage and setting
                // it again scales from the original, not from an already scaled copy.
                base.BackgroundImage = _backgroundImage.GetScaledImage(false);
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
                // When a foreground Image is set, the base background is cleared so only the image
                // shows. Setting Image to null brings back the scaled background image.
                base.BackgroundImage = value == null ? BackgroundImage.GetScaledImage(false) : null;
                base.Image = value;
            }
        }

        #endregion

        #region " Methods "

        protected override void OnPaint(PaintEventArgs pe)
        {
            // In design mode this drawing replaces base.OnPaint, so the Image itself is not
            // painted there.
            if (DesignMode)
            {
                var designerColor = Color.Yellow;
                var rect = this.ClientRectangle;
                // Inset by PaddingExtra. With the default of 1 on every side, a 50x30 client area
                // gives rect2 from (1,1) to (49,29), which is 48x28.
                var rect2 = Rectangle.FromLTRB(
                    rect.Left + PaddingExtra.Left,
                    rect.Top + PaddingExtra.Top,
                    rect.Right - PaddingExtra.Right,
                    rect.Bottom - PaddingExtra.Bottom
                    );
                Graphics g = pe.Graphics;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                if (DpiEx.Scaled)
                {
                    g.PixelOffsetMode = PixelOffsetMode.Half;
                }
                // The designer outline appears only when no runtime border thickness is set. It
                // uses BorderColor, or yellow when that is empty.
                if (this.BorderThickness <= 0)
                {
                    using (var pen = new Pen(!BorderColor.IsEmpty ? BorderColor : designerColor))
                    {
                        using (var solidBrush = new SolidBrush(this.BackColor))
                        {
                            g.DrawRoundRectangle(new RoundRectangleArgs
                            {
                                Rectangle = rect2,
                                CornerRadius = CornerRadius,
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
                if (!Enabled)
                {
                    using (var pen = new Pen(designerColor, DpiEx.GetScaledValue(1f, DpiEx.ScaleXY.X)))
                    {
                        // Draws two diagonals between opposite corners. In the 50x30 example they
                        // run from (1,1) to (48,28) and from (1,28) to (48,1).
                        g.DrawLine(pen, new Point(rect2.Left, rect2.Top), new Point(rect2.Right - 1, rect2.Bottom - 1));
                        g.DrawLine(pen, new Point(rect2.Left, rect2.Bottom - 1), new Point(rect2.Right - 1, rect2.Top));
                    }
                }
            }
            else
            {
                base.OnPaint(pe);
            }
            // Runs after either branch, so in the designer and at run time the border is drawn
            // over the picture. It covers the full client rectangle, ignores PaddingExtra and uses
            // an unscaled pen width.
            if (!this.BorderColor.IsEmpty && this.BorderThickness > 0)
            {
                var rectClient = this.ClientRectangle;
                var g = pe.Graphics;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                if (DpiEx.Scaled)
                {
                    g.PixelOffsetMode = PixelOffsetMode.Half;
                }
                using (var pen = new Pen(this.BorderColor, this.BorderThickness))
                {
                    g.DrawRoundRectangle(new RoundRectangleArgs
                    {
                        Rectangle = rectClient,
                        CornerRadius = this.CornerRadius,
                        DrawBorder = true,
                        BorderPen = pen,
                        ScaleX = DpiEx.ScaleX,
                        ScaleY = DpiEx.ScaleY
                    });
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            // The container is released only on an explicit dispose, and only when it is not null,
            // before the base cleanup runs.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            this.SuspendLayout();
            // 
            // PictureBoxEx
            // 
            this.BackColor = System.Drawing.Color.Transparent;
            this.Margin = new System.Windows.Forms.Padding(0);
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();
            this.ResumeLayout(false);
        }
    }
    #endregion

    #endregion

    #region " FFMpeg "

    /// <summary>
    /// 用于FFmpeg运行时锁设置Bounds，防止引发死锁
    /// </summary>
    public class PictureBoxExFFMpeg : PictureBoxEx
    {
        /// <summary>
        /// Takes CommonClass.pic_lock for every move or resize, so bounds changes wait while other
        /// code holds that lock. Monitor locks are reentrant, so a thread that already holds the
        /// lock does not block here.
        /// </summary>
        protected override void SetBoundsCore(int x, int y, int width, int height, BoundsSpecified specified)
        {
            lock (CommonClass.pic_lock)
            {
                base.SetBoundsCore(x, y, width, height, specified);
            }
        }
    }

    #endregion
}
