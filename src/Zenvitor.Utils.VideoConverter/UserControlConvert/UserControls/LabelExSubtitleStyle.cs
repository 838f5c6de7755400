/*
 * Draws a subtitle style preview by turning the text into a GraphicsPath inside a padded client
 * area and painting it in layers. The layers are an optional background box, an optional offset
 * shadow, an optional outline, and then the text filled with TextColor. A layer is skipped
 * whenever its color in StyleColors is empty. Mouse enter and leave set a hover flag and repaint.
 * OnPaint then adds a rounded frame when hovered or Selected. Insets, offsets and pen widths go
 * through DpiEx scaling.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Model;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls
{
    internal class LabelExSubtitleStyle : LabelEx
    {
        /// <summary>
        /// Set by the mouse enter and leave handlers and read in OnPaint to decide whether to draw
        /// the frame and which pen color it gets.
        /// </summary>
        private volatile bool _mouseEntered;

        private IContainer components;

        public LabelExSubtitleStyle()
        {
            InitializeComponent();
            base.Font = Fonts.Font12;
            // Double buffering hides the separate layer draws, and ResizeRedraw repaints
            // everything on resize because all layout is derived from the client size.
            base.DoubleBuffered = ResizeRedraw = true;
            SetStyle(ControlStyles.Selectable | ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }

        public Color TextColor { get; set; }

        public SubtitleStyleColors StyleColors { get; set; }

        public StringFormat StringFormat { get; set; }

        /// <summary>
        /// Read only in OnPaint, so a change shows after the next repaint.
        /// </summary>
        public bool Selected { get; set; }

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            _mouseEntered = true;
            Invalidate();
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            _mouseEntered = false;
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Rectangle clientRect = ClientRectangle;
            Graphics graphics = e.Graphics;
            graphics.TextRenderingHint = TextRenderingHint.AntiAliasGridFit;
            graphics.SmoothingMode = SmoothingMode.AntiAlias;
            graphics.PixelOffsetMode = PixelOffsetMode.Half;

            using (GraphicsPath textPath = new GraphicsPath())
            {
                Rectangle textRect = clientRect;
                // Negative values shrink the rectangle on both sides; an unscaled -8 turns a 100
                // px wide client into an 84 px wide text area.
                textRect.Inflate(DpiEx.GetScaledValue(-8, DpiEx.ScaleXY.X), DpiEx.GetScaledValue(-4, DpiEx.ScaleXY.Y));
                // AddString takes its em size in pixels here, while Font.Size is in Font.Unit; a
                // factor of 96/72 turns a 12-point font into 16 px.
                float emSize = Font.Size * DpiEx.UnitToPixelFactors(Font.Unit).X;
                // The single path is reused by the shadow, outline and fill, which keeps all three
                // aligned.
                textPath.AddString(Text, Font.FontFamily, (int)Font.Style, emSize, textRect, StringFormat);

                if (!StyleColors.TextBackColor.IsEmpty)
                {
                    using (SolidBrush backBrush = new SolidBrush(StyleColors.TextBackColor))
                    {
                        SizeF textSize = graphics.MeasureString(Text, Font, PointF.Empty, StringFormat);
                        // Centers the measured text in textRect; an 84 px area holding 40 px of
                        // text starts 22 px from its left edge.
                        PointF origin = new PointF(textRect.Left + (textRect.Width - textSize.Width) / 2f,
                                                   textRect.Top + (textRect.Height - textSize.Height) / 2f);
                        RectangleF backRect = new RectangleF(origin, textSize);
                        backRect.Inflate(DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X), DpiEx.GetScaledValue(1, DpiEx.ScaleXY.Y));
                        graphics.FillRectangle(backBrush, backRect);
                    }
                }

                if (!StyleColors.TextShadowColor.IsEmpty)
                {
                    using (Pen shadowPen = new Pen(StyleColors.TextShadowColor, DpiEx.GetScaledValue(2.5f, DpiEx.ScaleXY.X)))
                    {
                        float offsetX = DpiEx.GetScaledValue(0.5f, DpiEx.ScaleXY.X);
                        float offsetY = DpiEx.GetScaledValue(0.5f, DpiEx.ScaleXY.Y);
                        // Translations accumulate, so the three strokes land at 0.5, 1.0 and 1.5
                        // scaled offsets down and right. ResetTransform afterwards keeps the
                        // outline and fill unshifted.
                        for (int step = 0; step < 3; step++)
                        {
                            graphics.TranslateTransform(offsetX, offsetY);
                            graphics.DrawPath(shadowPen, textPath);
                        }
                        graphics.ResetTransform();
                    }
                }

                if (!StyleColors.TextBorderColor.IsEmpty)
                {
                    // The stroke straddles the path, and the fill drawn after it covers the inner
                    // half, so only the outer part shows as a border.
                    using (Pen borderPen = new Pen(StyleColors.TextBorderColor, DpiEx.GetScaledValue(2.5f, DpiEx.ScaleXY.X)))
                    {
                        graphics.DrawPath(borderPen, textPath);
                    }
                }

                using (SolidBrush textBrush = new SolidBrush(TextColor))
                {
                    graphics.FillPath(textBrush, textPath);
                }
            }

            // Hover takes precedence over selection for the frame color.
            if (_mouseEntered || Selected)
            {
                Rectangle frameRect = clientRect;
                // A 1 px inset keeps the frame stroke within the client bounds.
                frameRect.Inflate(DpiEx.GetScaledValue(-1, DpiEx.ScaleXY.X), DpiEx.GetScaledValue(-1, DpiEx.ScaleXY.Y));
                graphics.DrawRoundRectangle(new RoundRectangleArgs
                {
                    Rectangle = frameRect,
                    CornerRadius = new ArcRadiusF(6f),
                    ScaleX = DpiEx.ScaleX,
                    ScaleY = DpiEx.ScaleY,
                    DrawBorder = true,
                    BorderPen = _mouseEntered ? Pens.Red : Pens.DarkCyan
                });
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            SuspendLayout();
            TextAlign = ContentAlignment.MiddleCenter;
            ResumeLayout(false);
        }
    }
}
