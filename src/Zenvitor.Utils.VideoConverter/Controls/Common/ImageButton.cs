/*
 * ImageButton is a flat WinForms button that paints itself from per-state colors and images
 * (normal, hover, down and disabled). The GetX methods pick the value for the current state,
 * Refresh copies the results into ForeColor, BackColor, BorderColor, Image and BackgroundImage,
 * and OnPaint draws the background, image and text from those copies. Hover and press state come
 * from private ButtonBase members read through reflection. Mouse enter, leave, down and up,
 * resizing, and changes to Enabled or Disabled call Refresh, so a state change becomes a repaint.
 * Tooltip text goes to the form's or a parent's ToolTip if one is found, and otherwise to one
 * shared ToolTip.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Controls.Utils;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;

#endregion

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    // ReSharper disable DelegateSubtraction

    /// <inheritdoc cref="Button" />
    /// <summary>
    ///     Class ImageButton.
    /// </summary>
    public class ImageButton : Button, INotifyPropertyChanging, INotifyPropertyChanged
    {
        #region Fields

        /// <summary>
        /// Kept alongside Enabled: when true, the mouse overrides, OnClick and hit-testing ignore
        /// the user even if the control is Enabled.
        /// </summary>
        private volatile bool _disabled;
        /// <summary>
        /// True only while a non-null DisableImage has been assigned; RefreshImages then uses that
        /// image instead of a faded copy of the state image.
        /// </summary>
        private volatile bool _customDisableImage;
        /// <summary>
        /// Same as _customDisableImage, but for DisableBackgroundImage.
        /// </summary>
        private volatile bool _customBackgroundDisableImage;
        private Image _disableImage;
        private Image _disableBackgroundImage;
        private string _tooltipText;

        /// <summary>
        /// Set while Refresh recomputes the state properties, so a nested Refresh call during that
        /// time skips the recomputation and only runs base.Refresh.
        /// </summary>
        [CLSCompliant(false)] protected volatile bool Refreshing;

        #endregion

        #region Constructors

        /// <summary>
        ///     Initializes a new instance of the class.
        /// </summary>
        public ImageButton()
        {
            // When either flag is false, ProcessCmdKey swallows that key.
            AcceptReturn = AcceptSpace = true;

            // Written on base because BackColor below is a new auto-property that hides the base
            // one; the base value stays Transparent while the new one holds the fill that
            // DrawBackground paints.
            base.BackColor = Color.Transparent;

            // Runs before the flat appearance setup below, so those explicit values come last.
            InitializeComponent();

            // Zero border width and transparent flat fills leave the look to the Normal, Hover,
            // Down and Disable properties that Refresh applies.
            FlatStyle = FlatStyle.Flat;
            FlatAppearance.BorderSize = 0;
            FlatAppearance.BorderColor = Color.FromArgb(0);
            FlatAppearance.CheckedBackColor = Color.Transparent;
            FlatAppearance.MouseOverBackColor = Color.Transparent;
            FlatAppearance.MouseDownBackColor = Color.Transparent;

            // One pixel on each side, scaled for DPI; OnPaint shrinks the client rectangle by it
            // and GetPreferredSize adds it back.
            PaddingExtra = new Padding(1).GetScaledPadding();
            ImageTextSpacing = 2;
            Font = Global.Fonts.Font12;

            // Double buffering limits flicker, ResizeRedraw repaints on every size change, and
            // transparent-back-color support with Opaque off lets the parent show through a
            // transparent BackColor.
            DoubleBuffered = ResizeRedraw = true;
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Reads a private ButtonBase flag through reflection; if the member was not found, the ?.
        /// gives null and GetValueOrDefault turns it into false. IsDown and IsHover below work the
        /// same way.
        /// </summary>
        protected bool IsPressed => (InfoMouseIsPressed?.GetValue(this) as bool?).GetValueOrDefault();

        public bool IsDown => (InfoMouseIsDown?.GetValue(this) as bool?).GetValueOrDefault();

        public bool IsHover => (InfoMouseIsOver?.GetValue(this) as bool?).GetValueOrDefault();

        /// <summary>
        /// Looks only at the mouse state and ignores Disabled and Enabled.
        /// </summary>
        public bool IsNormal => !IsDown && !IsHover;

        /// <summary>
        /// One process-wide ToolTip serves every ImageButton that has no form or parent tooltip.
        /// ShowAlways is set on each access so tips also show while the form is not active.
        /// </summary>
        protected static ToolTip DefaultToolTip
        {
            get
            {
                Singleton<ToolTip>.Instance.ShowAlways = true;
                return Singleton<ToolTip>.Instance;
            }
        }

        /// <summary>
        /// Acts only when the text changes. If GetTooltip finds a form or parent ToolTip, the
        /// control is first removed from the shared one so the text shows once, and then set on the
        /// found one. Any exception from the lookup or SetToolTip is ignored, but the new text is
        /// still stored.
        /// </summary>
        public virtual string TooltipText
        {
            get { return _tooltipText; }
            set
            {
                if (_tooltipText != value)
                {
                    _tooltipText = value;
                    try
                    {
                        var toolTip = GetTooltip();
                        if (toolTip != null)
                        {
                            DefaultToolTip.SetToolTip(this, null);
                            toolTip.SetToolTip(this, TooltipText);
                        }
                        else
                        {
                            DefaultToolTip.SetToolTip(this, TooltipText);
                        }
                    }
                    catch { }
                }
            }
        }

        /// <summary>
        /// Color.Empty is the default for all twelve state colors and means "not set"; the GetX
        /// methods fall back to the Normal color for it.
        /// </summary>
        [DefaultValue(typeof(Color), "")]
        public Color NormalForeColor { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color DownForeColor { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color HoverForeColor { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color DisableForeColor { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color NormalBackColor { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color DownBackColor { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color HoverBackColor { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color DisableBackColor { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color NormalBorderColor { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color DownBorderColor { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color HoverBorderColor { get; set; }

        [DefaultValue(typeof(Color), "")]
        public Color DisableBorderColor { get; set; }

        /// <summary>
        /// The current border color, written by Refresh from GetBorderColor and read by the draw
        /// methods.
        /// </summary>
        public Color BorderColor { get; set; }

        public Image NormalImage { get; set; }

        public Image DownImage { get; set; }

        public Image HoverImage { get; set; }

        /// <summary>
        /// The setter also records whether a custom disabled image is present; assigning null
        /// switches RefreshImages back to fading the state image.
        /// </summary>
        public Image DisableImage
        {
            get { return _disableImage; }
            set
            {
                _disableImage = value;
                _customDisableImage = DisableImage != null;
            }
        }

        public Image NormalBackgroundImage { get; set; }

        public Image DownBackgroundImage { get; set; }

        public Image HoverBackgroundImage { get; set; }

        /// <summary>
        /// Same flag handling as DisableImage, for the background image.
        /// </summary>
        public Image DisableBackgroundImage
        {
            get { return _disableBackgroundImage; }
            set
            {
                _disableBackgroundImage = value;
                _customBackgroundDisableImage = DisableBackgroundImage != null;
            }
        }

        /// <summary>
        /// Scaled horizontal shift of the text when an image is present (DrawText), also added to
        /// the preferred width when there is both an image and text.
        /// </summary>
        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(2)]
        public int ImageTextSpacing { get; set; }

        [DefaultValue(typeof(Padding), @"1,1,1,1")]
        [Bindable(true)]
        [Category("Appearance")]
        public Padding PaddingExtra { get; set; }

        [DefaultValue(typeof(ArcRadiusF), @"0,0,0,0")]
        [Bindable(true)]
        [Category("Appearance")]
        public ArcRadiusF CornerRadius { get; set; }

        /// <summary>
        /// Zero means DrawBackground draws no border; the design-mode outline uses 1 in that case.
        /// </summary>
        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(0)]
        public int BorderThickness { get; set; }

        /// <summary>
        /// Hides Control.BackColor; this is the fill that DrawBackground paints and that Refresh
        /// sets from GetBackColor.
        /// </summary>
        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(Color), "Transparent")]
        public new Color BackColor { get; set; }

        /// <summary>
        /// Re-declared to forward to the base property with a designer default of true, matching
        /// InitializeComponent.
        /// </summary>
        [Bindable(true)]
        [Category("Behavior")]
        [DefaultValue(true)]
        public new bool UseCompatibleTextRendering
        {
            get { return base.UseCompatibleTextRendering; }
            set { base.UseCompatibleTextRendering = value; }
        }

        /// <summary>
        /// Enabled changes force this to !Enabled, but Disabled can also be set to true while the
        /// control stays Enabled.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [Category("Appearance")]
        [DefaultValue(false)]
        [Bindable(true, BindingDirection.TwoWay)]
        public bool Disabled
        {
            get { return _disabled; }
            set
            {
                // Captured before assignment so DisabledChanged is raised only on a real change;
                // re-assigning the same value still refreshes.
                var e = _disabled != value;

                if (IsHandleCreated && !Disposing && !IsDisposed)
                {
                    // The synthetic MouseUp and MouseLeave run while _disabled is still false, so
                    // the overrides pass them on and refresh, clearing any pressed or hover look.
                    // After the assignment they would be ignored and the button could stay drawn
                    // as pressed.
                    if (value)
                    {
                        var p = MousePosition;
                        OnMouseUp(new MouseEventArgs(MouseButtons, 1, p.X, p.Y, 0));
                        OnMouseLeave(new MouseEventArgs(MouseButtons, 1, p.X, p.Y, 0));
                    }
                }

                _disabled = value;

                if (IsHandleCreated && !Disposing && !IsDisposed)
                {
                    // Recomputes images and colors for the new state; before the handle exists,
                    // OnHandleCreated makes up for this.
                    Refresh();
                }

                if (e)
                {
                    OnDisabledChanged();
                }
            }
        }

        [DefaultValue(true)]
        public bool AcceptReturn { get; set; }

        [DefaultValue(true)]
        public bool AcceptSpace { get; set; }

        protected override bool ShowFocusCues => false;

        /// <summary>
        /// The hand cursor is the default; ResetCursor returns to it.
        /// </summary>
        protected override Cursor DefaultCursor => Cursors.Hand;

        #endregion

        #region Events

        /// <summary>
        /// Raised by the Disabled setter only when the value actually changes.
        /// </summary>
        public event EventHandler DisabledChanged;

        #endregion

        #region Methods

        protected virtual void OnDisabledChanged() => DisabledChanged.Raise(this, EventArgs.Empty);

        /// <summary>
        /// Sets the re-declared properties to the values named in their DefaultValue attributes;
        /// BackColor here is the hiding property, not the base one.
        /// </summary>
        private void InitializeComponent()
        {
            SuspendLayout();

            AutoEllipsis = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            BackColor = Color.Transparent;
            BackgroundImageLayout = ImageLayout.Center;
            FlatStyle = FlatStyle.Flat;
            Margin = new Padding(0);
            TextImageRelation = TextImageRelation.ImageBeforeText;
            UseCompatibleTextRendering = true;
            UseVisualStyleBackColor = false;

            ResumeLayout(false);
        }

        /// <summary>
        /// Precedence: Disabled or not Enabled gives DisableForeColor, then down gives
        /// DownForeColor (or HoverForeColor if Down is empty), then hover gives HoverForeColor,
        /// else NormalForeColor. An empty result falls back to Normal; for example, pressed with
        /// Down and Hover both empty gives NormalForeColor.
        /// </summary>
        protected virtual Color GetForeColor()
        {
            var c = Disabled || !Enabled ? DisableForeColor :
                IsDown ? !DownForeColor.IsEmpty ? DownForeColor : HoverForeColor :
                IsHover ? HoverForeColor :
                NormalForeColor;
            if (c.IsEmpty)
            {
                return NormalForeColor;
            }
            return c;
        }

        /// <summary>
        /// Same precedence and Normal fallback as GetForeColor, over the back colors.
        /// </summary>
        protected virtual Color GetBackColor()
        {
            var c = Disabled || !Enabled ? DisableBackColor :
                IsDown ? !DownBackColor.IsEmpty ? DownBackColor : HoverBackColor :
                IsHover ? HoverBackColor :
                NormalBackColor;
            if (c.IsEmpty)
            {
                return NormalBackColor;
            }
            return c;
        }

        /// <summary>
        /// Same precedence and Normal fallback as GetForeColor, over the border colors.
        /// </summary>
        protected virtual Color GetBorderColor()
        {
            var c = Disabled || !Enabled ? DisableBorderColor :
                IsDown ? !DownBorderColor.IsEmpty ? DownBorderColor : HoverBorderColor :
                IsHover ? HoverBorderColor :
                NormalBorderColor;
            if (c.IsEmpty)
            {
                return NormalBorderColor;
            }
            return c;
        }

        /// <summary>
        /// Same state precedence as the colors: down uses DownImage, then HoverImage; a null result
        /// falls back to NormalImage. The chosen image is passed through GetScaledImage(false)
        /// before it is returned.
        /// </summary>
        protected virtual Image GetImage()
        {
            Image i;
            if (!Disabled && Enabled)
            {
                if (!IsDown)
                {
                    i = IsHover ? HoverImage : NormalImage;
                }
                else
                {
                    i = DownImage ?? HoverImage;
                }
            }
            else
            {
                i = DisableImage;
            }

            if (i == null)
            {
                i = NormalImage;
            }

            return i.GetScaledImage(false);
        }

        /// <summary>
        /// Mirrors GetImage for the background images.
        /// </summary>
        protected virtual Image GetBackgroundImage()
        {
            Image i;
            if (!Disabled && Enabled)
            {
                if (!IsDown)
                {
                    i = IsHover ? HoverBackgroundImage : NormalBackgroundImage;
                }
                else
                {
                    i = DownBackgroundImage ?? HoverBackgroundImage;
                }
            }
            else
            {
                i = DisableBackgroundImage;
            }

            if (i == null)
            {
                i = NormalBackgroundImage;
            }

            return i.GetScaledImage(false);
        }

        /// <summary>
        /// Override points so subclasses can show a tooltip or text other than the stored one;
        /// Refresh and OnPaint call these, not the properties.
        /// </summary>
        protected virtual string GetTooltipText() => TooltipText;

        protected virtual string GetText() => Text;

        public override void ResetCursor() => Cursor = DefaultCursor;

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);

            // Answering WM_NCHITTEST with -1 (HTTRANSPARENT) while Disabled passes mouse
            // hits to the window underneath, so a disabled button gets no hover or clicks. Design
            // mode is left out so the designer can still select the control.
            if (m.Msg == (int)WindowsMessages.NCHITTEST && !DesignMode && Disabled)
            {
                m.Result = new IntPtr(-1);
            }
        }

        /// <summary>
        /// Returning true marks the key as handled, so the base button never turns it into a click.
        /// keyData includes modifiers, so only the plain key is matched, and Shift+Return, for
        /// example, still goes through.
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            if ((!AcceptReturn && keyData == Keys.Return) || (!AcceptSpace && keyData == Keys.Space))
            {
                return true;
            }

            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>
        /// Clicks are dropped while Disabled even though Enabled may be true; ButtonBaseOnClick
        /// reaches the base handler directly.
        /// </summary>
        protected override void OnClick(EventArgs e)
        {
            if (!Disabled)
            {
                base.OnClick(e);
            }
        }

        protected override void OnMouseMove(MouseEventArgs mevent)
        {
            if (!Disabled)
            {
                base.OnMouseMove(mevent);
            }
        }

        /// <summary>
        /// Order: images first, then the three colors, then the tooltip. If GetTooltip finds a
        /// ToolTip, the control is removed from the shared one; otherwise the shared one is used.
        /// The text is set only when it differs from the current one. base.Refresh runs even when
        /// the Refreshing guard skipped the update.
        /// </summary>
        public override void Refresh()
        {
            if (!Refreshing)
            {
                Refreshing = true;

                RefreshImages();
                ForeColor = GetForeColor();
                BackColor = GetBackColor();
                BorderColor = GetBorderColor();
                try
                {
                    var toolTip = GetTooltip();
                    if (toolTip != null)
                    {
                        DefaultToolTip.SetToolTip(this, null);
                    }
                    else
                    {
                        toolTip = DefaultToolTip;
                    }
                    var toolTipText = GetTooltipText();
                    if (!string.Equals(toolTip.GetToolTip(this), toolTipText))
                    {
                        toolTip.SetToolTip(this, toolTipText);
                    }
                }
                catch { }

                Refreshing = false;
            }

            base.Refresh();
        }

        /// <summary>
        /// Search order: the toolTip field of a FormBase, then the first ToolTip in the form's
        /// private "components" container, then each parent's "components" container, moving
        /// outward until one holds a ToolTip. A disposed form is skipped, and the parent walk stops
        /// at the first disposed ancestor. Returns null if nothing is found.
        /// </summary>
        protected ToolTip GetTooltip()
        {
            ToolTip toolTip = null;

            var form = FindForm();
            if (form != null && !form.Disposing && !form.IsDisposed)
            {
                if (form is Forms.Base.FormBase formBase)
                {
                    toolTip = formBase.toolTip;
                }

                if (toolTip == null)
                {
                    var fi = form.GetType().GetField("components", BindingFlags.Instance | BindingFlags.NonPublic);
                    if (fi != null)
                    {
                        if (fi.GetValue(form) is IContainer ctn)
                        {
                            toolTip = ctn.Components.OfType<ToolTip>().FirstOrDefault();
                        }
                    }
                }
            }

            if (toolTip == null)
            {
                for (var c = Parent; c != null && !c.Disposing && !c.IsDisposed; c = c.Parent)
                {
                    var fi = c.GetType().GetField("components", BindingFlags.Instance | BindingFlags.NonPublic);
                    if (fi != null)
                    {
                        if (fi.GetValue(c) is IContainer ctn)
                        {
                            toolTip = ctn.Components.OfType<ToolTip>().FirstOrDefault();
                            if (toolTip != null)
                            {
                                break;
                            }
                        }
                    }
                }
            }

            return toolTip;
        }

        /// <summary>
        /// While Disabled or not Enabled, a custom disable image is used as is; otherwise the state
        /// image is passed through GetAlphaImage(76). With no DisableImage set, GetImage falls back
        /// to NormalImage, so the disabled look is a faded NormalImage.
        /// </summary>
        protected virtual void RefreshImages()
        {
            if (Disabled || !Enabled)
            {
                BackgroundImage = _customBackgroundDisableImage ? DisableBackgroundImage : GetBackgroundImage().GetAlphaImage(76);
                Image = _customDisableImage ? DisableImage : GetImage().GetAlphaImage(76);
            }
            else
            {
                BackgroundImage = GetBackgroundImage();
                Image = GetImage();
            }
        }

        /// <summary>
        /// Self-assignment runs the setter now that a handle exists, so it refreshes; the value is
        /// unchanged, so no DisabledChanged is raised.
        /// </summary>
        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            Disabled = Disabled;
        }

        /// <summary>
        /// Keeps Disabled equal to !Enabled, so re-enabling also clears a Disabled flag that was
        /// set on its own.
        /// </summary>
        protected override void OnEnabledChanged(EventArgs e)
        {
            base.OnEnabledChanged(e);
            Disabled = !Enabled;
        }

        /// <summary>
        /// Refresh comes after the base handler has updated the mouse flags that IsHover and IsDown
        /// read, so the hover image and colors are picked up.
        /// </summary>
        protected override void OnMouseEnter(EventArgs e)
        {
            if (!Disabled)
            {
                base.OnMouseEnter(e);

                if (IsHandleCreated && !Disposing && !IsDisposed)
                {
                    Refresh();
                }
            }
        }

        /// <summary>
        /// Same order as OnMouseEnter; also reached from the Disabled setter before the flag flips.
        /// </summary>
        protected override void OnMouseLeave(EventArgs e)
        {
            if (!Disabled)
            {
                base.OnMouseLeave(e);

                if (IsHandleCreated && !Disposing && !IsDisposed)
                {
                    Refresh();
                }
            }
        }

        /// <summary>
        /// Refreshing after the base handler lets IsDown report true and the Down image and colors
        /// show.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs mevent)
        {
            if (!Disabled)
            {
                base.OnMouseDown(mevent);

                if (IsHandleCreated && !Disposing && !IsDisposed)
                {
                    Refresh();
                }
            }
        }

        /// <summary>
        /// Refreshing after the base handler restores the hover or normal look once the press ends.
        /// </summary>
        protected override void OnMouseUp(MouseEventArgs mevent)
        {
            if (!Disabled)
            {
                base.OnMouseUp(mevent);

                if (IsHandleCreated && !Disposing && !IsDisposed)
                {
                    Refresh();
                }
            }
        }

        /// <summary>
        /// Paints the whole button without calling base.OnPaint, so this method also raises the
        /// Paint event itself at the end.
        /// </summary>
        protected override void OnPaint(PaintEventArgs pevent)
        {
            var clientRectangle = ClientRectangle;

            if (AutoEllipsis)
            {
                var prefSz = PreferredSize;
                // Turns on the base ellipsis tooltip only when the client area is smaller than the
                // preferred size; for example, width 80 with a preferred width of 120 gives true.
                InfoShowToolTip?.SetValue(this, clientRectangle.Width < prefSz.Width || clientRectangle.Height < prefSz.Height);
            }
            else
            {
                InfoShowToolTip?.SetValue(this, false);
            }

            if (GetStyle(ControlStyles.UserPaint))
            {
                // Under user painting, frames of an animated Image are advanced the same way the
                // base button would do.
                InfoAnimate.Invoke(this);
                ImageAnimator.UpdateFrames(Image);
            }

            // Checked arithmetic throws OverflowException instead of wrapping. A 100x30 client
            // area with PaddingExtra 1 gives the rectangle (1,1)-(99,29).
            var ph = Rectangle.FromLTRB(
                checked(clientRectangle.Left + PaddingExtra.Left),
                checked(clientRectangle.Top + PaddingExtra.Top),
                checked(clientRectangle.Right - PaddingExtra.Right),
                checked(clientRectangle.Bottom - PaddingExtra.Bottom));

            var g = pevent.Graphics;
            var oldSmoothingMode = g.SmoothingMode;
            var oldTextRenderingHint = g.TextRenderingHint;
            var oldPixelOffsetMode = g.PixelOffsetMode;
            // The graphics settings changed here are restored in finally, so later painters on the
            // same Graphics see the originals.
            try
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
                if (DpiEx.Scaled)
                {
                    g.PixelOffsetMode = PixelOffsetMode.Half;
                }

                // The design-mode outline is used only when CanDrawBackgroundDesignMode agrees;
                // otherwise the normal background is drawn.
                if (DesignMode && CanDrawBackgroundDesignMode())
                {
                    DrawBackgroundDesignMode(g, ph);
                }
                else
                {
                    DrawBackground(g, ph);
                }

                var text = GetText();
                var layout = GetLayoutData(text);

                // Image and text are drawn only where the layout gave them a non-empty area; the
                // StringFormat from the layout is disposed after DrawText, which makes its own
                // copy.
                if (!layout.imageBounds.Size.IsEmpty)
                {
                    DrawImage(g, layout.imageBounds);
                }

                if (!layout.textBounds.Size.IsEmpty)
                {
                    using (var format = layout.options.StringFormat)
                    {
                        DrawText(g, layout.textBounds, text, format);
                    }
                }
            }
            finally
            {
                g.SmoothingMode = oldSmoothingMode;
                g.TextRenderingHint = oldTextRenderingHint;
                g.PixelOffsetMode = oldPixelOffsetMode;
            }

            // Paint handlers are fetched from Events using the key held in Control's private
            // static EventPaint field and invoked here, because base.OnPaint is never called.
            if (Events[RuntimeExt.GetValue(InfoEventPaintKey, null)] is PaintEventHandler eh)
            {
                eh(this, pevent);
            }
        }

        /// <summary>
        /// True only for ImageButton itself; subclasses get the normal background in the designer
        /// unless they override this.
        /// </summary>
        protected virtual bool CanDrawBackgroundDesignMode() => GetType() == typeof(ImageButton);

        /// <summary>
        /// Uses a blue outline when BorderColor is empty and a width of at least 1, so a
        /// transparent button stays visible in the designer; a disabled button also gets an X drawn
        /// across it.
        /// </summary>
        protected virtual void DrawBackgroundDesignMode(Graphics g, RectangleF rect)
        {
            var penColor = Color.Blue;
            using (var borderPen = new Pen(BorderColor.IsEmpty ? penColor : BorderColor, BorderThickness > 0 ? BorderThickness : 1))
            using (var backgroundBrush = new SolidBrush(BackColor))
            {
                g.DrawRoundRectangle(
                    new RoundRectangleArgs()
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

            if (Disabled || !Enabled)
            {
                using (var penLine = new Pen(penColor, 1f.GetScaledValue(DpiEx.ScaleXY.X)))
                {
                    g.DrawLine(penLine, new PointF(rect.Left, rect.Top), new PointF(rect.Right - 1, rect.Bottom - 1));
                    g.DrawLine(penLine, new PointF(rect.Left, rect.Bottom - 1), new PointF(rect.Right - 1, rect.Top));
                }
            }
        }

        /// <summary>
        /// Does nothing when both BackColor and BorderColor are empty; the border is drawn only
        /// when BorderThickness is above zero.
        /// </summary>
        protected virtual void DrawBackground(Graphics g, RectangleF rect)
        {
            if (!BackColor.IsEmpty || !BorderColor.IsEmpty)
            {
                using (var borderPen = new Pen(BorderColor, BorderThickness))
                using (var backgroundBrush = new SolidBrush(BackColor))
                {
                    g.DrawRoundRectangle(
                        new RoundRectangleArgs()
                        {
                            Rectangle = rect,
                            CornerRadius = CornerRadius,
                            DrawBackground = !backgroundBrush.Color.IsEmpty,
                            BackgroundBrush = backgroundBrush,
                            DrawBorder = BorderThickness > 0 && !borderPen.Color.IsEmpty,
                            BorderPen = borderPen,
                            ScaleX = DpiEx.ScaleX,
                            ScaleY = DpiEx.ScaleY
                        });
                }
            }
        }

        /// <summary>
        /// Draws the Image property that RefreshImages set, not a freshly chosen state image.
        /// </summary>
        protected virtual void DrawImage(Graphics g, RectangleF rect)
        {
            var image = Image;
            if (image != null)
            {
                g.DrawImageCenter(image, rect);
            }
        }

        /// <summary>
        /// Single line with no wrapping, vertically centered, with an ellipsis when trimmed. The
        /// text moves right by the scaled ImageTextSpacing when an image exists. Fonts over 12
        /// points are drawn with AntiAliasGridFit, and the previous hint is restored afterwards.
        /// </summary>
        protected virtual void DrawText(Graphics g, RectangleF rect, string text, StringFormat stringFormat)
        {
            if (text != null)
            {
                var r = rect;

                if (Image != null)
                {
                    r.Offset(ImageTextSpacing.GetScaledValue(DpiEx.ScaleXY.X), 0);
                }

                using (var brush = new SolidBrush(ForeColor))
                using (var format = new StringFormat(stringFormat)
                {
                    LineAlignment = StringAlignment.Center,
                    Trimming = StringTrimming.EllipsisCharacter,
                    FormatFlags = stringFormat.FormatFlags | StringFormatFlags.NoWrap
                })
                {
                    if (Font.SizeInPoints > 12)
                    {
                        var o = g.TextRenderingHint;
                        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit;
                        g.DrawString(text, Font, brush, r, format);
                        g.TextRenderingHint = o;
                    }
                    else
                    {
                        g.DrawString(text, Font, brush, r, format);
                    }
                }
            }
        }

        /// <summary>
        /// Starts from the common layout for this control and text, then applies BorderThickness, a
        /// fixed padding of 2 and no focus fixup; text is shadowed while high contrast is on.
        /// </summary>
        internal virtual LayoutData GetLayoutData(string text = null)
        {
            var options = LayoutOptions.CommonLayout(this, text);
            options.borderSize = BorderThickness;
            options.paddingSize = 2;
            options.focusOddEvenFixup = false;
            options.textOffset = true;
            options.shadowedText = SystemInformation.HighContrast;
            return options.Layout();
        }

        /// <summary>
        /// Passes a font change on as a size change so layout handling tied to size runs for it as
        /// well.
        /// </summary>
        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);
            OnSizeChanged(EventArgs.Empty);
        }

        /// <summary>
        /// Refresh after a resize rebuilds the state images and colors before the repaint that
        /// ResizeRedraw triggers.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            Refresh();
        }

        /// <summary>
        /// With an empty proposedSize the base size is returned unchanged. Otherwise PaddingExtra,
        /// and the scaled ImageTextSpacing when there is both an image and text, are added to each
        /// dimension that passes IsClampNeq(0, int.MaxValue); for example, a base width of 60 with
        /// padding 1+1 becomes 62 plus the spacing.
        /// </summary>
        public override Size GetPreferredSize(Size proposedSize)
        {
            var text = GetText();
            var prefSize = base.GetPreferredSize(proposedSize);

            if (!proposedSize.IsEmpty)
            {
                return new Size(
                    prefSize.Width +
                    (prefSize.Width.IsClampNeq(0, int.MaxValue)
                    ? PaddingExtra.Left + PaddingExtra.Right + (Image != null && !string.IsNullOrEmpty(text) ? ImageTextSpacing.GetScaledValue(DpiEx.ScaleXY.X) : 0)
                    : 0),
                    prefSize.Height +
                    (prefSize.Height.IsClampNeq(0, int.MaxValue)
                    ? PaddingExtra.Top + PaddingExtra.Bottom
                    : 0));
            }

            return prefSize;
        }

        /// <summary>
        ///     For accessors.
        /// </summary>
        /// <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
        protected void ButtonBaseOnClick(EventArgs e) => base.OnClick(e);

        /// <summary>
        ///     For accessors.
        /// </summary>
        /// <param name="pevent">The <see cref="PaintEventArgs" /> instance containing the event data.</param>
        protected void ButtonBaseOnPaint(PaintEventArgs pevent) => base.OnPaint(pevent);

        #endregion

        #region Base Properties

        /// <summary>
        /// Hides Control.Enabled: sets the base value, mirrors it into Disabled and refreshes, so
        /// the disabled images and colors apply at once.
        /// </summary>
        [RefreshProperties(RefreshProperties.All)]
        [Category("Appearance")]
        [DefaultValue(true)]
        [Bindable(true, BindingDirection.TwoWay)]
        public new bool Enabled
        {
            get { return base.Enabled; }
            set
            {
                base.Enabled = value;
                Disabled = !value;
                Refresh();
            }
        }

        /// <summary>
        /// Re-declared so it shows in the designer; OnPaint uses it to decide whether the ellipsis
        /// tooltip may show.
        /// </summary>
        [Browsable(true)]
        [EditorBrowsable(EditorBrowsableState.Always)]
        [DefaultValue(true)]
        [Category("Behavior")]
        public new bool AutoEllipsis
        {
            get { return base.AutoEllipsis; }
            set { base.AutoEllipsis = value; }
        }

        [DefaultValue(AutoSizeMode.GrowAndShrink)]
        [Browsable(true)]
        [Category("Layout")]
        [EditorBrowsable(EditorBrowsableState.Always)]
        public new AutoSizeMode AutoSizeMode
        {
            get { return base.AutoSizeMode; }
            set { base.AutoSizeMode = value; }
        }

        /// <summary>
        /// Private, so only this class's own code binds to this forwarding property; it still
        /// changes the base FlatStyle.
        /// </summary>
        [Localizable(true)]
        [Category("Appearance")]
        [DefaultValue(FlatStyle.Flat)]
        private new FlatStyle FlatStyle
        {
            get { return base.FlatStyle; }
            set { base.FlatStyle = value; }
        }

        [DefaultValue(ImageLayout.Center)]
        [Localizable(true)]
        [Category("Appearance")]
        public override ImageLayout BackgroundImageLayout
        {
            get { return base.BackgroundImageLayout; }
            set { base.BackgroundImageLayout = value; }
        }

        [DefaultValue(TextImageRelation.ImageBeforeText)]
        [Localizable(true)]
        [Category("Appearance")]
        public new TextImageRelation TextImageRelation
        {
            get { return base.TextImageRelation; }
            set { base.TextImageRelation = value; }
        }

        #endregion

        #region PropertyChanging

        public event PropertyChangingEventHandler PropertyChanging;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Returns false and raises nothing when Equals finds the values equal. Otherwise it raises
        /// PropertyChanging, stores the value, raises PropertyChanged and returns true, using the
        /// name that ExtractPropertyName takes from the expression.
        /// </summary>
        protected virtual bool SetProperty<T>(ref T storage, T value, Expression<Func<T>> propertyExpression)
        {
            if (Equals(storage, value))
            {
                return false;
            }

            var propertyName = propertyExpression.ExtractPropertyName();
            OnPropertyChanging(propertyName);
            storage = value;
            OnPropertyChanged(propertyName);
            return true;
        }

        public void OnPropertyChanging(string propertyName) => PropertyChanging.Raise(this, new PropertyChangingEventArgs(propertyName));

        public void OnPropertyChanging<T>(Expression<Func<T>> propertyExpression) => OnPropertyChanging(propertyExpression.ExtractPropertyName());

        protected void OnPropertyChanged<T>(Expression<Func<T>> propertyExpression) => OnPropertyChanged(propertyExpression.ExtractPropertyName());

        protected void OnPropertyChanged(string propertyName) => PropertyChanged.Raise(this, new PropertyChangedEventArgs(propertyName));

        #endregion

        #region Reflection

        /// <summary>
        /// Each member is looked up once when the type initializes; the property readers and
        /// OnPaint's ShowToolTip calls use ?. so a member that was not found reads as false or does
        /// nothing.
        /// </summary>
        private static readonly MethodInfo InfoAnimate = typeof(ButtonBase).GetMethod("Animate", BindingFlags.Instance | BindingFlags.NonPublic, null, Type.EmptyTypes, new ParameterModifier[0]);
        private static readonly PropertyInfo InfoShowToolTip = typeof(ButtonBase).GetProperty("ShowToolTip", BindingFlags.Instance | BindingFlags.NonPublic);
        private static readonly PropertyInfo InfoMouseIsPressed = typeof(ButtonBase).GetProperty("MouseIsPressed", BindingFlags.Instance | BindingFlags.NonPublic);
        private static readonly PropertyInfo InfoMouseIsDown = typeof(ButtonBase).GetProperty("MouseIsDown", BindingFlags.Instance | BindingFlags.NonPublic);
        private static readonly PropertyInfo InfoMouseIsOver = typeof(ButtonBase).GetProperty("MouseIsOver", BindingFlags.Instance | BindingFlags.NonPublic);
        /// <summary>
        /// Key under which Control stores Paint handlers in Events, used at the end of OnPaint.
        /// </summary>
        private static readonly FieldInfo InfoEventPaintKey = typeof(Control).GetField("EventPaint", BindingFlags.Static | BindingFlags.NonPublic);

        #endregion
    }
}
