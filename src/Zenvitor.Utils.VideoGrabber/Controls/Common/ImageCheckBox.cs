/*
 * Extends ImageButton with a toggled Checked state that has its own set of colors, images, text
 * and tooltip for the normal, hover, down and disabled looks. When Checked is false, every Get*
 * override hands back the base button's value. When it is true, the override picks the checked
 * value for the current state, falling back first to the Normal*Checked value and then to the base
 * value. Changes go through SetChecked, which lets CheckedChanging handlers veto a change,
 * repaints the control and then raises CheckedChanged. A click flips the state unless Disabled is
 * set.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Zenvitor.Utils.VideoGrabber.Controls.Utils;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoGrabber.Controls.Common
{
    [DefaultProperty("Checked"), DefaultEvent("CheckedChanged")]
    public class ImageCheckBox : ImageButton
    {
        /// <summary>
        /// Backing flag for Checked; SetChecked writes it under a lock on the instance.
        /// </summary>
        private volatile bool _checked;
        /// <summary>
        /// True only while a non-null DisableImageChecked has been assigned; RefreshImages then
        /// uses that image as it is instead of making one with GetAlphaImage.
        /// </summary>
        private volatile bool _customDisableImageChecked;
        /// <summary>
        /// Same role as _customDisableImageChecked, for DisableBackgroundImageChecked.
        /// </summary>
        private volatile bool _customBackgroundDisableImageChecked;
        private Image _disableImageChecked;
        private Image _disableBackgroundImageChecked;
        private string _tooltipText;
        private string _tooltipTextChecked;

        public ImageCheckBox()
        {
            InitializeComponent();
        }


        #region Properties for Checked State

        [DefaultValue(typeof (Color), "")]
        public Color NormalForeColorChecked { get; set; }
        [DefaultValue(typeof (Color), "")]
        public Color DownForeColorChecked { get; set; }
        [DefaultValue(typeof (Color), "")]
        public Color HoverForeColorChecked { get; set; }
        [DefaultValue(typeof (Color), "")]
        public Color DisableForeColorChecked { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color NormalBackColorChecked { get; set; }
        [DefaultValue(typeof (Color), "")]
        public Color DownBackColorChecked { get; set; }
        [DefaultValue(typeof (Color), "")]
        public Color HoverBackColorChecked { get; set; }
        [DefaultValue(typeof (Color), "")]
        public Color DisableBackColorChecked { get; set; }

        [DefaultValue(typeof (Color), "")]
        public Color NormalBorderColorChecked { get; set; }
        [DefaultValue(typeof (Color), "")]
        public Color DownBorderColorChecked { get; set; }
        [DefaultValue(typeof (Color), "")]
        public Color HoverBorderColorChecked { get; set; }
        [DefaultValue(typeof (Color), "")]
        public Color DisableBorderColorChecked { get; set; }


        public Image NormalImageChecked { get; set; }
        public Image DownImageChecked { get; set; }
        public Image HoverImageChecked { get; set; }

        /// <summary>
        /// Assigning null clears the custom flag, so a disabled checked box goes back to a
        /// GetAlphaImage copy of the checked image.
        /// </summary>
        public Image DisableImageChecked
        {
            get { return _disableImageChecked; }
            set
            {
                _disableImageChecked = value;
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
        /// The new text is pushed to a tooltip only while unchecked; while checked it is just
        /// stored. If GetTooltip returns a tooltip, the text is cleared from DefaultToolTip and set
        /// on that tooltip, so only one of them shows it. Errors from the tooltip calls are
        /// swallowed.
        /// </summary>
        public override string TooltipText
        {
            get { return _tooltipText; }
            set
            {
                if (_tooltipText == value) return;
                _tooltipText = value;
                if (Checked) return;
                try
                {
                    var tt = GetTooltip();
                    if (tt != null)
                    {
                        DefaultToolTip.SetToolTip(this, null);
                        tt.SetToolTip(this, TooltipText);
                    }
                    else
                    {
                        DefaultToolTip.SetToolTip(this, TooltipText);
                    }
                }
                catch
                {
                }
            }
        }


        /// <summary>
        /// Mirror of TooltipText: the text is applied at once only while Checked is true and is
        /// otherwise just stored.
        /// </summary>
        public string TooltipTextChecked
        {
            get { return _tooltipTextChecked; }
            set
            {
                if (_tooltipTextChecked == value) return;
                _tooltipTextChecked = value;
                if (!Checked) return;
                try
                {
                    var tt = GetTooltip();
                    if (tt != null)
                    {
                        DefaultToolTip.SetToolTip(this, null);
                        tt.SetToolTip(this, TooltipTextChecked);
                    }
                    else
                    {
                        DefaultToolTip.SetToolTip(this, TooltipTextChecked);
                    }
                }
                catch
                {
                }
            }
        }

        #endregion

        #region Properties

        [RefreshProperties(RefreshProperties.All), Category("Appearance"), DefaultValue(false),
         Bindable(true, BindingDirection.TwoWay)]
        public string TextChecked { get; set; }

        [RefreshProperties(RefreshProperties.All), Category("Appearance"), DefaultValue(false),
         Bindable(true, BindingDirection.TwoWay)]
        public virtual bool Checked
        {
            get { return _checked; }
            set { SetChecked(value); }
        }

        /// <summary>
        /// Returns false only when a CheckedChanging handler vetoes the change. A call that does
        /// not change the value, or that succeeds, returns true. With raiseEvents false, no veto
        /// can happen and the events are skipped, but OnPropertyChanging and OnPropertyChanged
        /// still run. The control repaints only when its handle exists and it is not being
        /// disposed, so setting Checked before the control is shown is fine.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public virtual bool SetChecked(bool value, bool raiseEvents = true)
        {
            if (_checked != value)
                if (!OnCheckedChanging(raiseEvents)) return false;
            var changed = _checked != value;
            _checked = value;
            if (changed)
            {
                if (IsHandleCreated && !Disposing && !IsDisposed)
                    Refresh();
                OnCheckedChanged(raiseEvents);
            }
            return true;
        }


        public event HandledEventHandler CheckedChanging;

        /// <summary>
        /// Returns false when any CheckedChanging handler sets Handled, which tells SetChecked to
        /// keep the old value.
        /// </summary>
        protected virtual bool OnCheckedChanging(bool raiseEvents)
        {
            OnPropertyChanging(() => Checked);
            if (raiseEvents)
            {
                var args = new HandledEventArgs();
                CheckedChanging.Raise(this, args);
                if (args.Handled)
                    return false;
            }
            return true;
        }

        public event EventHandler CheckedChanged;

        protected virtual void OnCheckedChanged(bool raiseEvents)
        {
            OnPropertyChanged(() => Checked);
            if (raiseEvents)
                CheckedChanged.Raise(this, EventArgs.Empty);
        }

        #endregion

        /// <summary>
        /// Gives the flat appearance a zero-width border and transparent back colors for the
        /// checked, mouse-down and mouse-over states.
        /// </summary>
        private void InitializeComponent()
        {
            SuspendLayout();
            // ImageCheckBox
            FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            FlatAppearance.BorderSize = 0;
            FlatAppearance.CheckedBackColor = Color.Transparent;
            FlatAppearance.MouseDownBackColor = Color.Transparent;
            FlatAppearance.MouseOverBackColor = Color.Transparent;
            ResumeLayout(false);
        }

        /// <summary>
        /// Priority is disabled, then down, then hover, then normal. For example, a checked box
        /// under the mouse with no HoverForeColorChecked but a NormalForeColorChecked uses the
        /// normal checked color. If that is empty too, it uses the base color.
        /// </summary>
        protected override Color GetForeColor()
        {
            if (!Checked) return base.GetForeColor();
            var c = Disabled || !Enabled ? DisableForeColorChecked : (IsDown ? DownForeColorChecked : (IsHover ? HoverForeColorChecked : NormalForeColorChecked));
            return c.IsEmpty ? NormalForeColorChecked.IsEmpty ? base.GetForeColor() : NormalForeColorChecked : c;
        }

        /// <summary>
        /// Same selection and fallback rules as GetForeColor, applied to the back colors.
        /// </summary>
        protected override Color GetBackColor()
        {
            if (!Checked) return base.GetBackColor();
            var c = Disabled || !Enabled ? DisableBackColorChecked : IsDown ? DownBackColorChecked : IsHover ? HoverBackColorChecked : NormalBackColorChecked;
            return c.IsEmpty ? NormalBackColorChecked.IsEmpty ? base.GetBackColor() : NormalBackColorChecked : c;
        }

        /// <summary>
        /// Same selection and fallback rules as GetForeColor, applied to the border colors.
        /// </summary>
        protected override Color GetBorderColor()
        {
            if (!Checked) return base.GetBorderColor();
            var c = Disabled || !Enabled ? DisableBorderColorChecked : IsDown ? DownBorderColorChecked : IsHover ? HoverBorderColorChecked : NormalBorderColorChecked;
            return c.IsEmpty ? NormalBorderColorChecked.IsEmpty ? base.GetBorderColor() : NormalBorderColorChecked : c;
        }

        /// <summary>
        /// A missing state image falls back to NormalImageChecked. The chosen image goes through
        /// GetScaledImage, and the base image is used if that yields null.
        /// </summary>
        protected override Image GetImage()
        {
            if (!Checked) return base.GetImage();
            Image img;
            if (Disabled || !Enabled)
                img = DisableImageChecked;
            else if (IsDown)
                img = DownImageChecked;
            else if (IsHover)
                img = HoverImageChecked;
            else
                img = NormalImageChecked;
            if (img == null) img = NormalImageChecked;
            return img.GetScaledImage(false) ?? base.GetImage();
        }

        /// <summary>
        /// Background counterpart of GetImage, with the same state order and fallbacks.
        /// </summary>
        protected override Image GetBackgroundImage()
        {
            if (!Checked) return base.GetBackgroundImage();
            Image img;
            if (Disabled || !Enabled)
                img = DisableBackgroundImageChecked;
            else if (IsDown)
                img = DownBackgroundImageChecked;
            else if (IsHover)
                img = HoverBackgroundImageChecked;
            else
                img = NormalBackgroundImageChecked;
            if (img == null) img = NormalBackgroundImageChecked;
            return img.GetScaledImage(false) ?? base.GetBackgroundImage();
        }

        /// <summary>
        /// An empty or null TooltipTextChecked keeps the unchecked tooltip text while checked.
        /// </summary>
        protected override string GetTooltipText()
        {
            if (!Checked) return base.GetTooltipText();
            return string.IsNullOrEmpty(TooltipTextChecked) ? base.GetTooltipText() : TooltipTextChecked;
        }

        /// <summary>
        /// An empty or null TextChecked keeps the normal Text while checked.
        /// </summary>
        protected override string GetText()
        {
            if (!Checked) return base.GetText();
            return string.IsNullOrEmpty(TextChecked) ? base.GetText() : TextChecked;
        }

        /// <summary>
        /// While checked and disabled, a custom disabled image is used as it is. Without one,
        /// GetImage or GetBackgroundImage supplies the image, which falls back to the normal
        /// checked image, and that is passed through GetAlphaImage(76).
        /// </summary>
        protected override void RefreshImages()
        {
            if (!Checked)
            {
                base.RefreshImages();
                return;
            }
            if (Disabled || !Enabled)
            {
                BackgroundImage = _customBackgroundDisableImageChecked ? DisableBackgroundImageChecked : GetBackgroundImage().GetAlphaImage(76);
                Image = _customDisableImageChecked ? DisableImageChecked : GetImage().GetAlphaImage(76);
            }
            else
            {
                BackgroundImage = GetBackgroundImage();
                Image = GetImage();
            }
        }

        /// <summary>
        /// Disabled blocks both the Click event and the toggle. Click is raised before the toggle,
        /// so Click handlers still see the old Checked value. The toggle goes through the Checked
        /// setter, so CheckedChanging can still cancel it.
        /// </summary>
        protected override void OnClick(EventArgs e)
        {
            if (Disabled) return;
            base.OnClick(e);
            Checked = !Checked;
        }

        /// <summary>
        /// The exact type comparison makes derived classes return false here.
        /// </summary>
        protected override bool CanDrawBackgroundDesignMode()
        {
            return GetType() == typeof (ImageCheckBox);
        }

        /// <summary>
        /// The design-time frame is red when checked and green when unchecked. A set BorderColor
        /// overrides that frame color but not the color of the cross drawn for a disabled control.
        /// </summary>
        protected override void DrawBackgroundDesignMode(Graphics g, RectangleF rect)
        {
            var color = Checked ? Color.Red : Color.Green;
            using (var borderPen = new Pen(!BorderColor.IsEmpty ? BorderColor : color))
            using (var backBrush = new SolidBrush(BackColor))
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
            if (!Disabled && Enabled) return;
            //绘制 “×”
            using (var pen = new Pen(color, 1f.GetScaledValue(DpiEx.ScaleXY.X)))
            {
                g.DrawLine(pen, new PointF(rect.Left, rect.Top), new PointF(rect.Right - 1, rect.Bottom - 1));
                g.DrawLine(pen, new PointF(rect.Left, rect.Bottom - 1), new PointF(rect.Right - 1, rect.Top));
            }
        }

        /// <summary>
        /// The border size is one more than BorderThickness and the padding is fixed at 1. Shadowed
        /// text is used when Windows high contrast is on.
        /// </summary>
        internal override LayoutData GetLayoutData(string text = null)
        {
            var data = LayoutOptions.CommonLayout(this, text);
            data.borderSize = BorderThickness + 1;
            data.paddingSize = 1;
            data.focusOddEvenFixup = false;
            data.textOffset = true;
            data.shadowedText = SystemInformation.HighContrast;
            return data.Layout();
        }
    }
}
