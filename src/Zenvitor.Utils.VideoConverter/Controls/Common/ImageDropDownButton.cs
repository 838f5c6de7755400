/*
 * A drop-down button built on ImageCheckBox. The inherited Checked flag is reused to mean
 * "drop-down is open", and only the handlers attached to the assigned ToolStripDropDown or Form
 * change it. A mouse press is hit-tested into a content area and an arrow strip on the right. In
 * SplitMode the content area raises ButtonClick; otherwise both areas call ShowDropDown, which
 * opens or closes the drop-down. Painting picks colors and images from the disabled, checked,
 * pressed and hover state, then draws a separator and an arrow image or triangle in the strip, and
 * layout reserves the strip's width.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Controls.Utils;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Cursors = System.Windows.Forms.Cursors;
using Padding = System.Windows.Forms.Padding;
using RectangleF = System.Drawing.RectangleF;

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    [DefaultProperty("Text")]
    [DefaultEvent("Click")]
    public class ImageDropDownButton : ImageCheckBox
    {
        /// <summary>
        /// Container for designer components; nothing in this class assigns it.
        /// </summary>
        protected System.ComponentModel.IContainer components;

        /// <summary>
        /// These flags are true only while a non-null custom disabled arrow image is set, and only
        /// the two image setters below change them. GetDropDownButtonImage reads them to choose
        /// between the custom image and a half-transparent copy of the normal one.
        /// </summary>
        private volatile bool _customDisableDropDownButtonImageCheck;
        private volatile bool _customDisableDropDownButtonImage;
        private Image _disableDropDownButtonImage;
        private Image _disableDropDownButtonImageChecked;
        /// <summary>
        /// Backing fields kept private so the property setters can move event subscriptions from
        /// the old target to the new one.
        /// </summary>
        private Form _dropDownForm;
        private ToolStripDropDown _dropDownMenu;

        /// <summary>
        /// InitializeComponent runs first, then the defaults that match the DefaultValue attributes
        /// below (strip width 16, triangle 6).
        /// </summary>
        public ImageDropDownButton()
        {
            this.InitializeComponent();

            // This is the unscaled width of the arrow strip at the right edge. How a value of zero
            // or below is treated differs per method; see DrawBackground, OnMouseDown,
            // GetLayoutData and GetPreferredSize.
            DropDownButtonWidth = 16f;
            DropDownTriangleHeight = 6f;
            DropDownDirection = ToolStripDropDownDirection.Default;
            SeparatorLineColor = SystemColors.ControlDarkDark;
        }

        /// <summary>
        /// When true, a press on the content area raises ButtonClick, and only the arrow strip
        /// opens the drop-down. When false, the whole control opens it.
        /// </summary>
        [DefaultValue(false)]
        public bool SplitMode { get; set; }

        /// <summary>
        /// This is the pen color for the separator that DrawBackground paints in SplitMode only.
        /// </summary>
        public Color SeparatorLineColor { get; set; }

        [DefaultValue(16)]
        public float DropDownButtonWidth { get; set; }

        /// <summary>
        /// This is the arrow image shown while open. When it is null, GetDropDownButtonImage flips
        /// the unchecked arrow image with Rotate180FlipX instead.
        /// </summary>
        public Image NormalDropDownButtonImageChecked { get; set; }

        public Image DisableDropDownButtonImageChecked
        {
            get { return _disableDropDownButtonImageChecked; }
            set
            {
                _disableDropDownButtonImageChecked = value;
                // Assigning null clears the flag, so the disabled checked arrow falls back to an
                // alpha copy of NormalDropDownButtonImageChecked.
                _customDisableDropDownButtonImageCheck = this.DisableDropDownButtonImageChecked != null;
            }
        }

        public Image NormalDropDownButtonImage { get; set; }

        public Image HoverDropDownButtonImage { get; set; }

        public Image DownDropDownButtonImage { get; set; }

        public Image DisableDropDownButtonImage
        {
            get { return _disableDropDownButtonImage; }
            set
            {
                _disableDropDownButtonImage = value;
                // Assigning null clears the flag, so the disabled arrow falls back to
                // NormalDropDownButtonImage drawn at alpha 128.
                _customDisableDropDownButtonImage = this.DisableDropDownButtonImage != null;
            }
        }

        /// <summary>
        /// A value below 1 turns off the arrow in DrawBackground. Otherwise the scaled value is the
        /// arrow image's height and half of the fallback triangle's base width.
        /// </summary>
        [DefaultValue(6)]
        public float DropDownTriangleHeight { get; set; }

        /// <summary>
        /// Default lets ShowDropDown pick a quadrant-based direction, but only when DropDownSource
        /// is null and the button sits on a form.
        /// </summary>
        [DefaultValue(ToolStripDropDownDirection.Default)]
        public ToolStripDropDownDirection DropDownDirection { get; set; }

        /// <summary>
        /// This offset is passed to Show relative to the anchor control. It goes through
        /// GetScaledPoint only when the anchor is this button.
        /// </summary>
        public Point DropDownPosition { get; set; }

        /// <summary>
        /// When set, the menu anchors to this control, and DropDownPosition and DropDownDirection
        /// are used unchanged.
        /// </summary>
        public Control DropDownSource { get; set; }

        /// <summary>
        /// When true and DropDownForm is set, ShowDropDown shows that form instead of the menu.
        /// </summary>
        [DefaultValue(false)]
        public bool ShowAsForm { get; set; }

        /// <summary>
        /// The setter moves the Opening, Closing and Closed handlers to the new menu, so Checked
        /// follows only the current menu. Synchronized locks on this instance while the setter
        /// runs.
        /// </summary>
        public ToolStripDropDown DropDownMenu
        {
            get { return _dropDownMenu; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // Reassigning the same menu skips the block, so handlers are never subscribed
                // twice.
                if (_dropDownMenu != value)
                {
                    if (this.DropDownMenu != null)
                    {
                        this.DropDownMenu.Opening -= this.DropDownMenuOnOpening;
                        this.DropDownMenu.Closing -= this.DropDownMenuOnClosing;
                        this.DropDownMenu.Closed -= this.DropDownMenuOnClosed;
                    }

                    _dropDownMenu = value;

                    if (this.DropDownMenu != null)
                    {
                        this.DropDownMenu.Opening += this.DropDownMenuOnOpening;
                        this.DropDownMenu.Closing += this.DropDownMenuOnClosing;
                        this.DropDownMenu.Closed += this.DropDownMenuOnClosed;
                    }
                }
            }

        }

        /// <summary>
        /// Uses the same swap pattern as DropDownMenu, with VisibleChanged keeping Checked equal to
        /// the form's visibility.
        /// </summary>
        public Form DropDownForm
        {
            get { return _dropDownForm; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (_dropDownForm != value)
                {
                    if (this.DropDownForm != null)
                    {
                        this.DropDownForm.VisibleChanged -= this.DropDownFormOnVisibleChanged;
                    }

                    _dropDownForm = value;

                    if (this.DropDownForm != null)
                    {
                        this.DropDownForm.VisibleChanged += this.DropDownFormOnVisibleChanged;
                    }
                }
            }
        }

        /// <summary>
        /// Returns a fresh array copy of the menu's items, or an empty array when there is no menu.
        /// </summary>
        public ToolStripItem[] DropDownItems
        {
            get { return this.DropDownMenu == null ? new ToolStripItem[0] : this.DropDownMenu.Items.OfType<ToolStripItem>().ToArray(); }
        }

        /// <summary>
        /// OfType keeps only ToolStripMenuItem entries, so separators and other item types are left
        /// out.
        /// </summary>
        public ToolStripMenuItem[] DropDownMenuItems
        {
            get { return this.DropDownMenu == null ? new ToolStripMenuItem[0] : this.DropDownMenu.Items.OfType<ToolStripMenuItem>().ToArray(); }
        }

        /// <summary>
        /// The getter reads base.Checked and the setter discards its value. Outside code therefore
        /// can't open or close the state; only the menu and form handlers write base.Checked.
        /// </summary>
        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        [DefaultValue(false)]
        public override bool Checked
        {
            get { return base.Checked; }
            set
            {
            }
        }

        /// <summary>
        /// ImageAlign is redeclared so its DefaultValue, MiddleLeft, matches what
        /// InitializeComponent assigns.
        /// </summary>
        [Localizable(true)]
        [Category("Appearance")]
        [DefaultValue(ContentAlignment.MiddleLeft)]
        public new ContentAlignment ImageAlign
        {
            get { return base.ImageAlign; }
            set { base.ImageAlign = value; }
        }

        public event MouseEventHandler ButtonClick;

        /// <summary>
        /// OnMouseDown calls this only in SplitMode, for presses on the content area.
        /// </summary>
        protected virtual void OnButtonClick(MouseEventArgs e)
        {
            this.ButtonClick.Raise(this, e);
        }

        /// <summary>
        /// Closing is cancelled for a focus change, an outside click or an item click while the
        /// cursor is over this button. That press then reaches OnMouseDown, and ShowDropDown sees
        /// Checked true and calls Close itself.
        /// </summary>
        protected virtual void DropDownMenuOnClosing(object sender, ToolStripDropDownClosingEventArgs e)
        {
            e.Cancel = (e.CloseReason == ToolStripDropDownCloseReason.AppFocusChange || e.CloseReason == ToolStripDropDownCloseReason.AppClicked || e.CloseReason == ToolStripDropDownCloseReason.ItemClicked) && this.RectangleToScreen(this.ClientRectangle).Contains(Control.MousePosition);
        }

        /// <summary>
        /// Clearing base.Checked and invalidating repaints the arrow in its closed direction and
        /// colors.
        /// </summary>
        protected virtual void DropDownMenuOnClosed(object sender, ToolStripDropDownClosedEventArgs e)
        {
            base.Checked = false;
            this.Invalidate();
        }

        /// <summary>
        /// Checked becomes true before the menu appears, so the repaint already shows the open
        /// state; opening is never cancelled here.
        /// </summary>
        protected virtual void DropDownMenuOnOpening(object sender, CancelEventArgs e)
        {
            base.Checked = true;
            this.Invalidate();
        }

        /// <summary>
        /// A sender that isn't a Form leaves Checked unchanged, but the control still repaints.
        /// </summary>
        private void DropDownFormOnVisibleChanged(object sender, EventArgs eventArgs)
        {
            var f = sender as Form;
            if (f != null)
            {
                base.Checked = f.Visible;
            }
            this.Invalidate();
        }

        /// <summary>
        /// The flat appearance is fully transparent with no border, so base painting adds no colors
        /// of its own over the custom drawing.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // FlatAppearance
            // 
            this.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.FlatAppearance.BorderSize = 0;
            this.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.ImageAlign = ContentAlignment.MiddleLeft;
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Priority is checked, then disabled, then pressed, then hover. A pressed button with no
        /// Down image uses the Hover image. When checked and enabled with no checked image, the
        /// first non-null of Down, Hover and Normal is flipped with Rotate180FlipX. A disabled
        /// button without a custom image uses NormalDropDownButtonImage at alpha 128. A null result
        /// makes DrawBackground fill a triangle instead.
        /// </summary>
        protected virtual Image GetDropDownButtonImage()
        {
            Image image;

            if (!this.Checked)
            {
                if (!this.Disabled && this.Enabled)
                {
                    if (!this.IsDown)
                    {
                        image = this.IsHover ? this.HoverDropDownButtonImage : this.NormalDropDownButtonImage;
                    }
                    else
                    {
                        image = this.DownDropDownButtonImage ?? this.HoverDropDownButtonImage;
                    }
                }
                else
                {
                    // Without a custom disabled image, the normal arrow is drawn half transparent
                    // (alpha 128).
                    image = _customDisableDropDownButtonImage ? this.DisableDropDownButtonImage : this.NormalDropDownButtonImage.AlphaImage(128);
                }
            }
            else
            {
                if (!this.Disabled && this.Enabled)
                {
                    image = this.NormalDropDownButtonImageChecked ?? (((this.DownDropDownButtonImage ?? this.HoverDropDownButtonImage) ?? this.NormalDropDownButtonImage).RotateFlipImage(RotateFlipType.Rotate180FlipX));
                }
                else
                {
                    // Disabled while checked uses the custom checked image, or else the checked
                    // image at alpha 128.
                    image = _customDisableDropDownButtonImageCheck ? this.DisableDropDownButtonImageChecked : this.NormalDropDownButtonImageChecked.AlphaImage(128);
                    // If that still gives null, the enabled checked choice is used instead.
                    if (image == null)
                    {
                        image = this.NormalDropDownButtonImageChecked ?? (((this.DownDropDownButtonImage ?? this.HoverDropDownButtonImage) ?? this.NormalDropDownButtonImage).RotateFlipImage(RotateFlipType.Rotate180FlipX));
                    }
                }
            }
            // Final fallback when the state-specific image is missing; the result can still be
            // null, which DrawBackground handles.
            if (image == null)
            {
                image = this.NormalDropDownButtonImage ?? this.NormalDropDownButtonImageChecked;
            }
            return image.GetScaledImage();
        }

        /// <summary>
        /// Priority is disabled, then checked or pressed, then hover, then normal. An empty Down
        /// color falls back to Hover, and an empty result falls back to Normal. For example,
        /// checked with empty Down and Hover colors gives NormalForeColor.
        /// </summary>
        protected override Color GetForeColor()
        {
            Color color = this.Disabled || !this.Enabled
                ? this.DisableForeColor
                : ((this.Checked || this.IsDown)
                    ? (!this.DownForeColor.IsEmpty ? this.DownForeColor : this.HoverForeColor)
                    : this.IsHover
                        ? this.HoverForeColor : this.NormalForeColor);

            return color.IsEmpty ? this.NormalForeColor : color;
        }

        /// <summary>
        /// Uses the same state priority and empty-color fallbacks as GetForeColor, applied to back
        /// colors.
        /// </summary>
        protected override Color GetBackColor()
        {
            Color color = this.Disabled || !this.Enabled
                ? this.DisableBackColor
                : ((this.Checked || this.IsDown)
                    ? (!this.DownBackColor.IsEmpty ? this.DownBackColor : this.HoverBackColor)
                    : this.IsHover
                        ? this.HoverBackColor : this.NormalBackColor);

            return color.IsEmpty ? this.NormalBackColor : color;
        }

        /// <summary>
        /// Uses the same state priority and empty-color fallbacks as GetForeColor, applied to
        /// border colors.
        /// </summary>
        protected override Color GetBorderColor()
        {
            Color color = this.Disabled || !this.Enabled
                ? this.DisableBorderColor
                : ((this.Checked || this.IsDown)
                    ? (!this.DownBorderColor.IsEmpty ? this.DownBorderColor : this.HoverBorderColor)
                    : this.IsHover
                        ? this.HoverBorderColor : this.NormalBorderColor);

            return color.IsEmpty ? this.NormalBorderColor : color;
        }

        /// <summary>
        /// The open state reuses the pressed image. A null choice falls back to NormalImage, and a
        /// null scaled result falls back to base.GetImage().
        /// </summary>
        protected override Image GetImage()
        {
            Image image;

            if (!this.Disabled && this.Enabled)
            {
                if (!this.Checked && !this.IsDown)
                {
                    if (this.IsHover)
                    {
                        image = this.HoverImage;
                    }
                    else
                    {
                        image = this.NormalImage;
                    }
                }
                else
                {
                    image = this.DownImage ?? this.HoverImage;
                }
            }
            else
            {
                image = this.DisableImage;
            }
            if (image == null)
            {
                image = this.NormalImage;
            }
            return image.GetScaledImage() ?? base.GetImage();
        }

        /// <summary>
        /// Follows the same selection as GetImage, applied to background images, with
        /// base.GetBackgroundImage() as the last fallback.
        /// </summary>
        protected override Image GetBackgroundImage()
        {
            Image image;

            if (!this.Disabled && this.Enabled)
            {
                if (!this.Checked && !this.IsDown)
                {
                    if (this.IsHover)
                    {
                        image = this.HoverBackgroundImage;
                    }
                    else
                    {
                        image = this.NormalBackgroundImage;
                    }
                }
                else
                {
                    image = this.DownBackgroundImage ?? this.HoverBackgroundImage;
                }
            }
            else
            {
                image = this.DisableBackgroundImage;
            }
            if (image == null)
            {
                image = this.NormalBackgroundImage;
            }
            return image.GetScaledImage() ?? base.GetBackgroundImage();
        }

        /// <summary>
        /// Returns TooltipText unchanged; the open state does not alter it.
        /// </summary>
        protected override string GetTooltipText()
        {
            return this.TooltipText;
        }

        /// <summary>
        /// Returns Text unchanged; the open state does not alter it.
        /// </summary>
        protected override string GetText()
        {
            return this.Text;
        }

        /// <summary>
        /// Only the exact ImageDropDownButton type uses the design-mode drawing below; subclasses
        /// do not.
        /// </summary>
        protected override bool CanDrawBackgroundDesignMode()
        {
            return this.GetType() == typeof(ImageDropDownButton);
        }

        /// <summary>
        /// The design-time outline is red while checked and green otherwise, unless BorderColor is
        /// set. It adds a separator and an outlined arrow that flips when checked.
        /// </summary>
        protected override void DrawBackgroundDesignMode(Graphics g, RectangleF rect)
        {
            Color color = this.Checked ? Color.Red : Color.Green;
            using (var borderPen = new Pen(!this.BorderColor.IsEmpty ? this.BorderColor : color))
            {
                using (var backgroundBrush = new SolidBrush(this.BackColor))
                {
                    g.DrawRoundRectangle(new RoundRectangleArgs { Rectangle = rect, CornerRadius = this.CornerRadius, DrawBackground = !backgroundBrush.Color.IsEmpty, BackgroundBrush = backgroundBrush, DrawBorder = !borderPen.Color.IsEmpty, BorderPen = borderPen, ScaleX = DpiEx.ScaleX, ScaleY = DpiEx.ScaleY });
                }

                // The strip starts at the scaled width from the right edge, or covers the right
                // quarter when the width is negative. For example, a 100-wide rect with width 16
                // at scale 1 gives a strip from 84 to 100.
                RectangleF splitRect = RectangleF.FromLTRB(this.DropDownButtonWidth >= 0f ? rect.Right - this.DropDownButtonWidth.GetScaledValue(DpiEx.ScaleXY.X) : rect.Left + rect.Width * 0.75f, rect.Top, rect.Right, rect.Bottom);
                // A height below 1 becomes 0, which selects the small glyph branch further down.
                float triangleHeight = this.DropDownTriangleHeight >= 1f ? this.DropDownTriangleHeight.Clamp(1f, float.MaxValue).GetScaledValue(DpiEx.ScaleXY.X) : 0f;

                g.DrawLine(borderPen, new PointF(splitRect.Left, splitRect.Top), new PointF(splitRect.Left, splitRect.Bottom - 1));
                if (triangleHeight > 0f)
                {
                    // mult flips the triangle. With height 6 in a 24-tall strip, unchecked puts
                    // the base at Top+9 and the tip at Top+15 (pointing down); checked swaps them.
                    int mult = this.Checked ? -1 : 1;
                    PointF p1 = new PointF(splitRect.Left + splitRect.Width / 2 - triangleHeight, splitRect.Top + (splitRect.Height - triangleHeight * mult) / 2);
                    PointF p2 = new PointF(splitRect.Left + splitRect.Width / 2 + triangleHeight, splitRect.Top + (splitRect.Height - triangleHeight * mult) / 2);
                    PointF p3 = new PointF(splitRect.Left + splitRect.Width / 2, splitRect.Top + (splitRect.Height + triangleHeight * mult) / 2);

                    // When the strip is narrower than twice the height, the triangle is shifted
                    // left so its right corner sits one scaled unit inside. For example, a strip
                    // from 84 to 94 with height 6 gives p2.X of 95, so the offset is 94-1-95 = -2.
                    if (p2.X > splitRect.Right)
                    {
                        float offsetX = splitRect.Right - 1f.GetScaledValue(DpiEx.ScaleXY.X) - p2.X;

                        p1.X += offsetX;
                        p2.X += offsetX;
                        p3.X += offsetX;
                    }

                    g.DrawPolygon(borderPen, new[] { p1, p2, p3 });
                }
                else
                {
                    // This is the fallback glyph: half-width 4 scaled, centered horizontally in
                    // the whole rect near its top. Unchecked puts the base at Top+6 and the tip at
                    // Top+10; checked reverses them.
                    float sizeValue = 4f.GetScaledValue(DpiEx.ScaleXY.X);
                    float leanHeightDiff = this.Checked ? -0.5f : 0.5f;
                    PointF p1 = new PointF(rect.Left + rect.Width / 2 - sizeValue, rect.Top + sizeValue * 2 - sizeValue * leanHeightDiff);
                    PointF p2 = new PointF(rect.Left + rect.Width / 2 + sizeValue, rect.Top + sizeValue * 2 - sizeValue * leanHeightDiff);
                    PointF p3 = new PointF(rect.Left + rect.Width / 2, rect.Top + sizeValue * 2 + sizeValue * leanHeightDiff);

                    g.DrawPolygon(borderPen, new[] { p1, p2, p3 });
                }
            }
        }

        protected override void DrawBackground(Graphics g, RectangleF rect)
        {
            // The base background is painted first, so the separator and arrow are drawn over it.
            base.DrawBackground(g, rect);

            // A width of exactly 0 gives an empty strip at the right edge, and only a negative
            // width selects the right quarter.
            RectangleF splitRect = RectangleF.FromLTRB(this.DropDownButtonWidth >= 0f ? rect.Right - this.DropDownButtonWidth.GetScaledValue(DpiEx.ScaleXY.X) : rect.Left + rect.Width * 0.75f, rect.Top, rect.Right, rect.Bottom);
            RectangleF contentRect = RectangleF.FromLTRB(rect.Left, rect.Top, splitRect.Left, rect.Bottom);
            float triangleHeight = this.DropDownTriangleHeight >= 1f ? this.DropDownTriangleHeight.Clamp(1f, float.MaxValue).GetScaledValue(DpiEx.ScaleXY.X) : 0f;

            if (this.SplitMode)
            {
                // The separator appears only while checked or when IsNormal is false. Its length
                // comes from the image height, else the measured text height, else the content
                // height, plus one scaled unit at each end.
                if (this.Checked || !this.IsNormal)
                {
                    float contentHeight = contentRect.Height;
                    if (this.Image != null)
                    {
                        contentHeight = this.Image.Height;
                    }
                    else if (!string.IsNullOrEmpty(this.Text))
                    {
                        contentHeight = g.MeasureString(this.Text, this.Font).Height;
                    }
                    using (var splitPen = new Pen(this.SeparatorLineColor))
                    {
                        g.DrawLine(splitPen, new PointF(splitRect.Left, contentRect.Top + (contentRect.Height - contentHeight) / 2 - 1f.GetScaledValue(DpiEx.ScaleXY.Y)), new PointF(splitRect.Left, (contentRect.Height + contentHeight) / 2 + 1f.GetScaledValue(DpiEx.ScaleXY.Y)));
                    }
                }
            }

            // Nothing is drawn in the strip when DropDownTriangleHeight is below 1.
            if (triangleHeight > 0f)
            {
                Image buttonImage = GetDropDownButtonImage();
                if (buttonImage != null)
                {
                    // The image is scaled to the triangle height with its aspect ratio kept, then
                    // centered in the strip. For example, height 6 and a 16x8 image give 12x6.
                    SizeF imageSize = new SizeF(triangleHeight * buttonImage.Width / buttonImage.Height, triangleHeight);
                    g.DrawImage(buttonImage, Rectangle.Round(new RectangleF(new PointF(splitRect.Left + (splitRect.Width - imageSize.Width) / 2, splitRect.Top + (splitRect.Height - imageSize.Height) / 2), imageSize)));
                }
                else
                {
                    // With no image, a filled ControlDarkDark triangle is drawn: alpha 128 when
                    // disabled, 255 otherwise. It always points down and uses the same leftward
                    // shift as the design-mode triangle.
                    using (var brush = new SolidBrush(Color.FromArgb(this.Disabled || !this.Enabled ? 128 : 255, SystemColors.ControlDarkDark)))
                    {
                        PointF p1 = new PointF(splitRect.Left + splitRect.Width / 2 - triangleHeight, splitRect.Top + (splitRect.Height - triangleHeight) / 2);
                        PointF p2 = new PointF(splitRect.Left + splitRect.Width / 2 + triangleHeight, splitRect.Top + (splitRect.Height - triangleHeight) / 2);
                        PointF p3 = new PointF(splitRect.Left + splitRect.Width / 2, splitRect.Top + (splitRect.Height + triangleHeight) / 2);

                        if (p2.X > splitRect.Right)
                        {
                            float offsetX = splitRect.Right - 1f.GetScaledValue(DpiEx.ScaleXY.X) - p2.X;

                            p1.X += offsetX;
                            p2.X += offsetX;
                            p3.X += offsetX;
                        }
                        g.FillPolygon(brush, new[] { p1, p2, p3 });
                    }
                }
            }
        }

        /// <summary>
        /// Hit-testing uses the current cursor position in client coordinates rather than the
        /// event's. The content rect excludes PaddingExtra. Here the strip width counts only when
        /// above 0, otherwise the right quarter is used. A press in the padding opens nothing, and
        /// when Disabled is set, base handling is skipped as well.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs mevent)
        {
            if (!this.Disabled)
            {
                var point = PointToClient(Control.MousePosition);
                var mouse = Control.MouseButtons;

                var rect = this.ClientRectangle;
                var contentRect = Rectangle.FromLTRB(rect.Left + PaddingExtra.Left, rect.Top + PaddingExtra.Top, rect.Right - PaddingExtra.Right, rect.Bottom - PaddingExtra.Bottom);

                var splitRect = RectangleF.FromLTRB(this.DropDownButtonWidth > 0f ? contentRect.Right - this.DropDownButtonWidth.GetScaledValue(DpiEx.ScaleXY.X) : contentRect.Left + contentRect.Width * 0.75f, contentRect.Top, contentRect.Right, contentRect.Bottom);
                var normalRect = RectangleF.FromLTRB(contentRect.Left, contentRect.Top, splitRect.Left, contentRect.Bottom);

                if (normalRect.Contains(point))
                {
                    if (this.SplitMode)
                    {
                        // The event carries the live mouse buttons, a click count of 1, client
                        // coordinates and a wheel delta of 0.
                        this.OnButtonClick(new MouseEventArgs(mouse, 1, point.X, point.Y, 0));
                    }
                    else
                    {
                        ShowDropDown();
                    }
                }
                else if (splitRect.Contains(point))
                {
                    ShowDropDown();
                }
                base.OnMouseDown(mevent);
            }
        }

        /// <summary>
        /// Opens or closes the drop-down. When Checked is true it hides the form and closes the
        /// menu, and the handlers then clear Checked. Otherwise a form takes precedence over the
        /// menu.
        /// </summary>
        public void ShowDropDown()
        {
            if (this.Checked)
            {
                if (this.DropDownForm != null)
                {
                    this.DropDownForm.Hide();
                }
                if (this.DropDownMenu != null)
                {
                    this.DropDownMenu.Close();
                }
            }
            else
            {
                // The owning form is the owner passed to the drop-down form and the bounds used
                // for automatic placement.
                Form form = this.FindForm();

                Form ddForm = null;
                if (this.ShowAsForm)
                {
                    if (this.DropDownForm == null && !this.DropDownMenuItems.IsNullOrEmpty())
                    {
                        this.DropDownForm = null;
                    }
                    ddForm = this.DropDownForm;
                }

                // The form is shown owned by the button's form and activated. Returning here keeps
                // the menu from opening as well.
                if (ddForm != null)
                {
                    ddForm.Show(form);
                    ddForm.Activate();
                    return;
                }

                if (this.DropDownMenu != null)
                {
                    Control sourceCtrl = this.DropDownSource ?? this;
                    ToolStripDropDownDirection dropDirection = this.DropDownDirection;
                    Point position = this.DropDownSource != null ? this.DropDownPosition : this.DropDownPosition.GetScaledPoint();

                    // Automatic placement compares the button's screen center with the window's
                    // center. A button in the right half opens leftward and one in the lower half
                    // opens upward, so the menu grows toward the window's middle.
                    if (this.DropDownSource == null && dropDirection == ToolStripDropDownDirection.Default && form != null)
                    {
                        Rectangle winBounds = form.Bounds;
                        Point winCenter = new Point(winBounds.Left + winBounds.Width / 2, winBounds.Top + winBounds.Height / 2);

                        Point ctrlCenter = this.PointToScreen(new Point(this.Width / 2, this.Height / 2));

                        // The menu's preferred width centers it on the button. The anchor is
                        // clamped to the window bounds, shrunk by a scaled 2 and converted to
                        // button client coordinates.
                        Size preferredSize = this.DropDownMenu.GetPreferredSize(Size.Empty);

                        int gap = 2.GetScaledValue(DpiEx.ScaleXY.X);

                        winBounds.Inflate(-gap, -gap);
                        Rectangle clipRect = this.RectangleToClient(winBounds);

                        if (ctrlCenter.X > winCenter.X)
                        {
                            if (ctrlCenter.Y > winCenter.Y)
                            {
                                dropDirection = ToolStripDropDownDirection.AboveLeft;
                                // The anchor is the menu's right end, at the center plus half the
                                // menu width, capped at clipRect.Right. For example, a 100-wide
                                // button and a 200-wide menu give x = 150 unless the cap is
                                // smaller.
                                position = new Point(Math.Min(this.Width / 2 + preferredSize.Width / 2, clipRect.Right), (-2).GetScaledValue(DpiEx.ScaleXY.X) + PaddingExtra.Top);
                            }
                            else
                            {
                                dropDirection = ToolStripDropDownDirection.BelowLeft;
                                // The anchor sits just below the bottom edge, a scaled 2 lower,
                                // less the bottom padding.
                                position = new Point(Math.Min(this.Width / 2 + preferredSize.Width / 2, clipRect.Right), this.Height + 2.GetScaledValue(DpiEx.ScaleXY.X) - PaddingExtra.Bottom);
                            }
                        }
                        else
                        {
                            if (ctrlCenter.Y > winCenter.Y)
                            {
                                dropDirection = ToolStripDropDownDirection.AboveRight;
                                // The anchor is the menu's left end, at the center minus half the
                                // menu width, raised to clipRect.Left. For example, 50 - 100 = -50
                                // becomes clipRect.Left whenever that is larger.
                                position = new Point(Math.Max(this.Width / 2 - preferredSize.Width / 2, clipRect.Left), (-2).GetScaledValue(DpiEx.ScaleXY.X) + PaddingExtra.Top);
                            }
                            else
                            {
                                dropDirection = ToolStripDropDownDirection.BelowRight;
                                position = new Point(Math.Max(this.Width / 2 - preferredSize.Width / 2, clipRect.Left), this.Height + 2.GetScaledValue(DpiEx.ScaleXY.X) - PaddingExtra.Bottom);
                            }
                        }
                    }

                    // The position is relative to the anchor control, which is DropDownSource or
                    // this button.
                    this.DropDownMenu.Show(sourceCtrl, position, dropDirection);
                }
            }
        }


        #region LayoutData

        /// <summary>
        /// The right padding reserves the scaled strip width, so text and image are laid out left
        /// of the arrow; a width of 0 or below reserves nothing. In high-contrast mode the text is
        /// shadowed.
        /// </summary>
        internal override LayoutData GetLayoutData(string text = null)
        {
            LayoutOptions opts = LayoutOptions.CommonLayout(this, text);

            opts.borderSize = this.BorderThickness + 1;
            opts.paddingSize = 1;
            opts.focusOddEvenFixup = false;
            opts.textOffset = true;
            opts.shadowedText = SystemInformation.HighContrast;
            opts.paddingReserved = new Padding(0, 0, Convert.ToInt32(this.DropDownButtonWidth > 0f ? this.DropDownButtonWidth.GetScaledValue(DpiEx.ScaleXY.X) : 0f), 0);

            return opts.Layout();
        }

        /// <summary>
        /// Adds the scaled strip width to the base width, or a third of the base width when the
        /// strip width is 0 or below. For example, a base width of 90 with width 0 gives 120.
        /// </summary>
        public override Size GetPreferredSize(Size proposedSize)
        {
            var normalSize = base.GetPreferredSize(proposedSize);

            return new Size(normalSize.Width + Convert.ToInt32(this.DropDownButtonWidth > 0 ? this.DropDownButtonWidth.GetScaledValue(DpiEx.ScaleXY.X) : normalSize.Width / 3f), normalSize.Height);
        }

        #endregion


        #region Checked state

        /// <summary>
        /// The properties in this region can be set publicly, but their getters are private, so
        /// only this class can read them. They are hidden from the property grid and from binding.
        /// </summary>
        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color NormalForeColorChecked { private get; set; }


        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color DownForeColorChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color HoverForeColorChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color DisableForeColorChecked { private get; set; }


        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color NormalBackColorChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color DownBackColorChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color HoverBackColorChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color DisableBackColorChecked { private get; set; }


        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color NormalBorderColorChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color DownBorderColorChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color HoverBorderColorChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Color DisableBorderColorChecked { private get; set; }


        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Image NormalImageChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Image DownImageChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Image HoverImageChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Image DisableImageChecked { private get; set; }


        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Image NormalBackgroundImageChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Image DownBackgroundImageChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Image HoverBackgroundImageChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public Image DisableBackgroundImageChecked { private get; set; }


        /// <summary>
        /// These hold text and tooltip values for the open state, readable only inside this class.
        /// </summary>
        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public String TooltipTextChecked { private get; set; }

        [Bindable(false)]
        [Browsable(false)]
        [SettingsBindable(false)]
        public String TextChecked { private get; set; }

        #endregion

    }
}
