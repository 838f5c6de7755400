/*
 * ImageCheckBox extends ImageButton with a checked state that flips on each click and, while
 * checked, swaps in its own set of colors, images, text and tooltip. Every Get* override returns
 * the base value when unchecked; when checked it picks the Disable, Down, Hover or Normal variant
 * by state, falls back to the Normal checked variant, then to the base value. SetChecked is the
 * only path that changes the state: it lets OnCheckedChanging veto, stores the value, repaints a
 * live control, then calls OnCheckedChanged. RefreshImages copies the resolved images into Image
 * and BackgroundImage, fading them when disabled unless custom disabled images were set.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Controls.Utils;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    [DefaultProperty("Checked")]
    [DefaultEvent("CheckedChanged")]
    public class ImageCheckBox : ImageButton
    {
        #region "Fields"

        /// <summary>
        /// Backing field for Checked; it is only written inside SetChecked, which holds the
        /// instance lock.
        /// </summary>
        private volatile bool _checked;
        /// <summary>
        /// True only while a non-null DisableImageChecked is assigned; RefreshImages then uses that
        /// image instead of a faded copy of the checked image.
        /// </summary>
        private volatile bool _customDisableImageChecked;
        private volatile bool _customBackgroundDisableImageChecked;
        private Image _disableImageChecked;
        private Image _disableBackgroundImageChecked;
        #endregion

        #region "Constructor/Destructor"

        public ImageCheckBox()
        {
            InitializeComponent();
        }

        #endregion 

        #region "Properties"

        [DefaultValue(typeof(Color), "")]
        public Color NormalForeColorChecked { get; set; }
        [DefaultValue(typeof(Color), "")]
        public Color DownForeColorChecked { get; set; }
        [DefaultValue(typeof(Color), "")]
        public Color HoverForeColorChecked { get; set; }
        [DefaultValue(typeof(Color), "")]
        public Color DisableForeColorChecked { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color NormalBackColorChecked { get; set; }
        [DefaultValue(typeof(Color), "")]
        public Color DownBackColorChecked { get; set; }
        [DefaultValue(typeof(Color), "")]
        public Color HoverBackColorChecked { get; set; }
        [DefaultValue(typeof(Color), "")]
        public Color DisableBackColorChecked { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color NormalBorderColorChecked { get; set; }
        [DefaultValue(typeof(Color), "")]
        public Color DownBorderColorChecked { get; set; }
        [DefaultValue(typeof(Color), "")]
        public Color HoverBorderColorChecked { get; set; }
        [DefaultValue(typeof(Color), "")]
        public Color DisableBorderColorChecked { get; set; }

        public Image NormalImageChecked { get; set; }
        public Image DownImageChecked { get; set; }
        public Image HoverImageChecked { get; set; }
        public Image DisableImageChecked
        {
            get { return _disableImageChecked; }
            set
            {
                _disableImageChecked = value;
                // The flag follows the value, so assigning null clears it and the disabled look
                // goes back to fading.
                _customDisableImageChecked = DisableImageChecked != null;
            }
        }

        public Image NormalBackgroundImageChecked { get; set; }
        public Image DownBackgroundImageChecked { get; set; }
        public Image HoverBackgroundImageChecked { get; set; }
        public Image DisableBackgroundImageChecked
        {
            get { return _disableBackgroundImageChecked; }
            set
            {
                _disableBackgroundImageChecked = value;
                _customBackgroundDisableImageChecked = DisableBackgroundImageChecked != null;
            }
        }

        /// <summary>
        /// Stores the unchecked tooltip and pushes it to a tooltip right away only while unchecked;
        /// while checked only the field changes, so the checked tooltip stays shown.
        /// </summary>
        public override string TooltipText
        {
            get { return _tooltipText; }
            set
            {
                if (_tooltipText != value)
                {
                    _tooltipText = value;

                    if (!Checked)
                    {
                        // Any exception from the tooltip calls is swallowed, leaving the new text
                        // stored but possibly not shown.
                        try
                        {
                            var tooltip = GetTooltip();
                            if (tooltip != null)
                            {
                                //workaround: default tooltip sends an "empty window created" message to the parent window (each time!?!) - to prevent a recreation of the whole layered form
                                ImageButton.DefaultToolTip.SetToolTip(this, null);

                                tooltip.SetToolTip(this, TooltipText);
                            }
                            else
                                ImageButton.DefaultToolTip.SetToolTip(this, TooltipText);
                        }
                        catch { }
                    }
                }
            }
        }

        private string _tooltipText;


        /// <summary>
        /// Mirror of TooltipText for the checked state: the text is pushed to a tooltip only while
        /// Checked is true.
        /// </summary>
        public string TooltipTextChecked
        {
            get { return _tooltipTextChecked; }
            set
            {
                if (_tooltipTextChecked != value)
                {
                    _tooltipTextChecked = value;

                    if (Checked)
                    {
                        try
                        {
                            var tooltip = GetTooltip();
                            if (tooltip != null)
                            {
                                //workaround: default tooltip sends an "empty window created" message to the parent window (each time!?!) - to prevent a recreation of the whole layered form
                                ImageButton.DefaultToolTip.SetToolTip(this, null);

                                tooltip.SetToolTip(this, TooltipTextChecked);
                            }
                            else
                                ImageButton.DefaultToolTip.SetToolTip(this, TooltipTextChecked);
                        }
                        catch { }
                    }
                }
            }
        }

        private string _tooltipTextChecked;

        /// <summary>
        /// Gets or sets the text shown on the button while it is checked.
        /// </summary>
        [Bindable(true, BindingDirection.TwoWay)]
        [DefaultValue(false)]
        [Category("Appearance")]
        [RefreshProperties(RefreshProperties.All)]
        public string TextChecked
        {
            get;
            set;
        }
        
        /// <summary>
        /// Checked state of checkbox.
        /// </summary>
        /// <remarks>Changing the value of this property fires events: CheckedChanging, CheckedChanged.</remarks>
        [Category("Appearance")]
        [RefreshProperties(RefreshProperties.All)]
        [DefaultValue(false)]
        [Bindable(true, BindingDirection.TwoWay)]
        public virtual bool Checked
        {
            get { return _checked; }
            set { SetChecked(value); }
        }

        /// <summary>
        /// Set Checked property of checkbox.
        /// </summary>
        /// <remarks>Events CheckedChanging and CheckedChanged are fired only when value differs from the actual Checked value.</remarks>
        /// <returns>False if the change was cancelled, true otherwise.</returns>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public virtual bool SetChecked(bool value, bool raiseEvents = true)
        {
            // The veto is asked for only when the value really changes; on a veto _checked stays
            // as it was and false is returned. Example: _checked false, value true, a
            // CheckedChanging handler sets Handled, so the result is false and the box stays
            // unchecked. Setting the current value returns true without any events.
            if (_checked != value && !OnCheckedChanging(raiseEvents))
            {
                return false;
            }

            // Computed again because the veto check above is skipped when the value is unchanged.
            var changed = _checked != value;
            _checked = value;
            if (changed)
            {
                // A control with no handle, or one being disposed, is not repainted, but the
                // change events below still run.
                if (IsHandleCreated && !Disposing && !IsDisposed)
                    Refresh();

                // With raiseEvents false, OnPropertyChanged is still called; only the
                // CheckedChanged event is left out.
                OnCheckedChanged(raiseEvents);
            }

            return true;
        }

        /// <summary>
        /// Occurs before the checked state of checkbox is changed.
        /// </summary>
        public event HandledEventHandler CheckedChanging;

        /// <summary>
        /// Called before the checked state of checkbox is changed.
        /// </summary>
        protected virtual bool OnCheckedChanging(bool raiseEvents)
        {
            // Property-change notification runs even when raiseEvents is false, so in that case
            // the change can never be cancelled.
            OnPropertyChanging(() => Checked);
            if (raiseEvents)
            {
                var args = new HandledEventArgs();
                // Any handler that sets Handled to true cancels the change, and SetChecked then
                // returns false.
                CheckedChanging.Raise(this, args);
                if (args.Handled)
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Occurs after the checked state of checkbox has changed.
        /// </summary>
        public event EventHandler CheckedChanged;

        /// <summary>
        /// Called after the checked state of checkbox has changed.
        /// </summary>
        protected virtual void OnCheckedChanged(bool raiseEvents)
        {
            OnPropertyChanged(() => Checked);
            if (raiseEvents)
            {
                CheckedChanged.Raise(this, EventArgs.Empty);
            }
        }
        #endregion

        #region "Methods"

        #region "Initialization"
        /// <summary>
        /// Color.FromArgb(0, 0, 0, 0) is fully transparent; together with the transparent mouse and
        /// checked back colors and zero border size, the flat appearance adds no color of its own.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            //
            // ImageCheckBox
            //
            this.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.FlatAppearance.BorderSize = 0;
            this.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;

            this.ResumeLayout(false);
        }

        #endregion

        #region "Drawing"

        protected override Color GetForeColor()
        {
            if (!Checked)
                return base.GetForeColor();

            // Disabled wins over down, and down over hover. Example: checked, enabled, IsDown true
            // and DownForeColorChecked empty gives an empty color, so NormalForeColorChecked is
            // returned if set, else the unchecked base color.
            var color = Disabled || !Enabled
                            ? DisableForeColorChecked
                            : (IsDown ? DownForeColorChecked
                                    : IsHover ? HoverForeColorChecked
                                            : NormalForeColorChecked);

            if (color.IsEmpty)
                return NormalForeColorChecked.IsEmpty ? base.GetForeColor() : NormalForeColorChecked;
            
            return color;
        }

        protected override Color GetBackColor()
        {
            if (!Checked)
                return base.GetBackColor();

            // Same resolution order and fallback as GetForeColor, applied to the back colors.
            var color = Disabled || !Enabled
                            ? DisableBackColorChecked
                            : (IsDown ? DownBackColorChecked
                                    : IsHover ? HoverBackColorChecked
                                            : NormalBackColorChecked);

            if (color.IsEmpty)
                return NormalBackColorChecked.IsEmpty ? base.GetBackColor() : NormalBackColorChecked;
                       
            return color;
        }

        protected override Color GetBorderColor()
        {
            if (!Checked)
                return base.GetBorderColor();

            // Same resolution order and fallback as GetForeColor, applied to the border colors.
            var color = Disabled || !Enabled
                            ? DisableBorderColorChecked
                            : (IsDown ? DownBorderColorChecked
                                    : IsHover ? HoverBorderColorChecked
                                            : NormalBorderColorChecked);

            if (color.IsEmpty)
                return NormalBorderColorChecked.IsEmpty ? base.GetBorderColor() : NormalBorderColorChecked;

            return color;
        }

        protected override Image GetImage()
        {
            if (!Checked)
                return base.GetImage();

            var img = Disabled || !Enabled
                            ? DisableImageChecked
                            : (IsDown ? DownImageChecked
                                    : IsHover ? HoverImageChecked
                                            : NormalImageChecked);

            // A missing state image falls back to the normal checked image; when the scaled result
            // is null, the unchecked base image is used.
            if (img == null)
                img = NormalImageChecked;

            //apply dpi scaling
            return img.GetScaledImage(false) ?? base.GetImage();
        }

        protected override Image GetBackgroundImage()
        {
            if (!Checked)
                return base.GetBackgroundImage();

            var img = Disabled || !Enabled
                            ? DisableBackgroundImageChecked
                            : (IsDown ? DownBackgroundImageChecked
                                    : IsHover ? HoverBackgroundImageChecked
                                            : NormalBackgroundImageChecked);

            // Same fallback as GetImage: normal checked background image, then the unchecked base
            // background image.
            if (img == null)
                img = NormalBackgroundImageChecked;

            //apply dpi scaling
            return img.GetScaledImage(false) ?? base.GetBackgroundImage();
        }
    
        protected override string GetTooltipText()
        {
            // An empty checked tooltip falls back to the unchecked one.
            if (!Checked || string.IsNullOrEmpty(TooltipTextChecked))
                return base.GetTooltipText();
            return TooltipTextChecked;
        }

        protected override string GetText()
        {
            // An empty TextChecked keeps the unchecked text on the button while checked.
            if (!Checked || string.IsNullOrEmpty(TextChecked))
                return base.GetText();
            return TextChecked;
        }

        protected override void RefreshImages()
        {
            // An unchecked box keeps the images of the base refresh.
            if (!Checked)
            {
                base.RefreshImages();
                return;
            }

            // GetImage and GetBackgroundImage already resolve to the checked variants with their
            // fallbacks, so the faded copies come from the checked images.
            if (Disabled || !Enabled)
            {
                //alpha-fade the images
                BackgroundImage = _customBackgroundDisableImageChecked ? DisableBackgroundImageChecked : GetBackgroundImage().GetAlphaImage(76);
                // The custom flag, not a null check on the property, decides whether the supplied
                // disabled image is used.
                Image = _customDisableImageChecked ? DisableImageChecked : GetImage().GetAlphaImage(76);
            }
            else
            {
                BackgroundImage = GetBackgroundImage();
                Image = GetImage();
            }
        }

        /// <summary>
        /// The control's own Disabled flag blocks both the Click event and the toggle. base.OnClick
        /// runs first, so Click handlers still see the old Checked value.
        /// </summary>
        protected override void OnClick(EventArgs e)
        {
            if(!Disabled)
            {
                base.OnClick(e);

                // Goes through SetChecked with events raised, so a CheckedChanging handler can
                // cancel the toggle.
                Checked = !Checked;            
            }
        }

        /// <summary>
        /// Subclasses get false here, so this design-mode background is only drawn for the exact
        /// ImageCheckBox type.
        /// </summary>
        protected override bool CanDrawBackgroundDesignMode()
        {
            return GetType() == typeof (ImageCheckBox);
        }

        protected override void DrawBackgroundDesignMode(Graphics g, RectangleF rect)
        {
            // Red marks checked and green unchecked; this color is used for the border when
            // BorderColor is empty and for the disabled cross.
            var typeColor = Checked ? Color.Red : Color.Green;

            // Background and border are each drawn only when their color is not empty.
            using (var borderPen = new Pen(!BorderColor.IsEmpty ? BorderColor : typeColor))
            {
                using (var backBrush = new SolidBrush(BackColor))
                {
                    g.DrawRoundRectangle(new RoundRectangleArgs
                    {
                        Rectangle = rect,
                        CornerRadius = CornerRadius,
                        DrawBackground = !backBrush.Color.IsEmpty,
                        BackgroundBrush = backBrush,
                        DrawBorder = !borderPen.Color.IsEmpty,
                        BorderPen = borderPen,
                        ScaleX = DpiEx.ScaleX,
                        ScaleY = DpiEx.ScaleY
                    });
                }
            }

            // A disabled control gets an X across its bounds; the 1F insets keep both lines inside
            // the right and bottom edges.
            if (Disabled || !Enabled)
            {
                using (var pen = new Pen(typeColor, DpiEx.GetScaledValue(1F, DpiEx.ScaleXY.X)))
                {
                    g.DrawLine(pen, new PointF(rect.Left, rect.Top), new PointF(rect.Right - 1F, rect.Bottom - 1F));
                    g.DrawLine(pen, new PointF(rect.Left, rect.Bottom - 1F), new PointF(rect.Right - 1F, rect.Top));
                }
            }
        }

        internal override LayoutData GetLayoutData(string text = null)
        {
            var opt = LayoutOptions.CommonLayout(this, text);

            // Border size is the thickness plus one; checked arithmetic throws OverflowException
            // instead of wrapping if BorderThickness is int.MaxValue.
            opt.borderSize = checked(BorderThickness + 1);
            opt.paddingSize = 1;
            opt.focusOddEvenFixup = false;
            opt.textOffset = true;
            // Text is drawn shadowed only when the system is in high-contrast mode.
            opt.shadowedText = SystemInformation.HighContrast;

            return opt.Layout();
        }

        #endregion

        #endregion
    }
}
