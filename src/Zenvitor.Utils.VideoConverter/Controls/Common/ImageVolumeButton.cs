/*
 * Provides a drop-down button whose popup is a vertical volume tip created once in the
 * constructor, with Volume (0 to 100) kept in step in both directions. Opening the popup pushes
 * the current volume into it and positions it; changes in the popup flow back through the Volume
 * setter. At volume 0 the "Muted" image set replaces the base images, and a change that crosses
 * zero triggers Refresh so the icon switches. ShowAsForm and DropDownForm have private setters and
 * are hidden from the designer, so the popup cannot be swapped.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Controls.Forms.NoActive;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Boolean = System.Boolean;
using EventArgs = System.EventArgs;
using Int32 = System.Int32;

namespace Zenvitor.Utils.VideoConverter.Controls.Common {
    public class ImageVolumeButton : ImageDropDownButton {
        
        public ImageVolumeButton() {
            // Event handlers are attached before DropDownForm is assigned, so the tip is wired
            // when the base class gets it.
            ShowAsForm = true;
            InitializeComponent();
            _volumeTip = new VerticalVolumeTip();
            _volumeTip.VisibleChanged += VolumeTipOnVisibleChanged;
            _volumeTip.VolumeValueChanged += VolumeTipOnVolumeValueChanged;
            DropDownForm = _volumeTip;
        }
        #region Properties
        private readonly VerticalVolumeTip _volumeTip;
        public Image NormalImageMuted {get; set; }
        public Image DownImageMuted { get; set; } 
        public Image HoverImageMuted {get; set; }
        /// <summary>
        /// The flag records whether a disabled muted image was supplied; RefreshImages uses it to
        /// choose between that image and a faded copy.
        /// </summary>
        private volatile bool _customDisableImageMuted;
        private Image _disableImageMuted;
        public Image DisableImageMuted {
            get {
                return _disableImageMuted;
            }
            set {
                _disableImageMuted = value;
                _customDisableImageMuted = DisableImageMuted != null;
            }
        }
        public Image NormalBackgroundImageMuted { get; set; } 
        public Image DownBackgroundImageMuted { get; set; } 
        public Image HoverBackgroundImageMuted { get; set; } 
        /// <summary>
        /// Same role as the image flag, but for the muted background image.
        /// </summary>
        private volatile bool _customDisableBackgroundImageMuted;
        private Image _disableBackgroundImageMuted;
        public Image DisableBackgroundImageMuted {
            get {
                return _disableBackgroundImageMuted;
            }
            set {
                _disableBackgroundImageMuted = value;
                _customDisableBackgroundImageMuted = DisableBackgroundImageMuted != null;
            }
        }

        private int _volume;
        [Bindable(true, BindingDirection.TwoWay)]
        public int Volume {
            get { return _volume; }
            // The value is clamped, so 150 stores 100. Work happens only when SetProperty reports
            // a change, so assigning the same value twice does nothing. Refresh runs only when
            // crossing zero: 30 to 0 refreshes, 30 to 50 does not.
            set {
                Int32 volume = Volume;
                if (SetProperty(ref _volume, value.Clamp(0, 100), () => Volume))
                {
                    _volumeTip.VolumeValue = Volume;
                    if (volume > 0 && Volume <= 0 || volume <= 0 && Volume > 0)
                        Refresh();
                }
            }
        }
        /// <summary>
        /// The private setter keeps outside code from turning off form display of the volume popup.
        /// </summary>
        [DefaultValue(true)]
        [Browsable(false)]
        public new bool ShowAsForm {
            get {
                return base.ShowAsForm;
            }
            private set {
                base.ShowAsForm = value;
            }
        }
        [Browsable(false)]
        public new Form DropDownForm {
            get {
                return base.DropDownForm;
            }
            private set {
                base.DropDownForm = value;
            }
        }
        #endregion
        #region Override
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.FlatAppearance.BorderSize = 0;
            this.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;

            ShowAsForm = true;

            this.ResumeLayout(false);
        }
        /// <summary>
        /// On show, the popup gets the current volume and the screen point at the button's
        /// horizontal center, one pixel above its top edge.
        /// </summary>
        private void VolumeTipOnVisibleChanged(object sender, EventArgs e)
        {
            if (_volumeTip.Visible)
            {
                _volumeTip.VolumeValue = Volume;
                _volumeTip.SetLocation(PointToScreen(new Point(Width / 2, -1)));
            }
        }
        /// <summary>
        /// Going through Volume applies the same clamping and zero-crossing refresh as any other
        /// assignment.
        /// </summary>
        private void VolumeTipOnVolumeValueChanged(object sender, EventArgs e)
        {
            Volume = _volumeTip.VolumeValue;
        }

        /// <summary>
        /// Muted images are chosen by priority: disabled, then down or checked, then hover, then
        /// normal. A missing one falls back to NormalImageMuted, then to the base image if scaling
        /// yields null. Volume 0 while hovering with no HoverImageMuted gives NormalImageMuted.
        /// </summary>
        protected override Image GetImage()
        {
            if (Volume > 0) return base.GetImage();
            var image = ((Disabled || !Enabled) ? DisableImageMuted : ((Checked || IsDown) ? DownImageMuted : (IsHover ? HoverImageMuted : NormalImageMuted))) ?? NormalImageMuted;
            return DpiEx.GetScaledImage(image, false) ?? base.GetImage();
        }
        protected override Image GetBackgroundImage()
        {
            if (Volume > 0) return base.GetBackgroundImage();
            var image = ((Disabled || !Enabled) ? DisableBackgroundImageMuted : ((Checked || IsDown) ? DownBackgroundImageMuted : (IsHover ? HoverBackgroundImageMuted : NormalBackgroundImageMuted))) ?? NormalBackgroundImageMuted;
            return DpiEx.GetScaledImage(image, false) ?? base.GetBackgroundImage();
        }
        /// <summary>
        /// At volume 0 and disabled, with no custom disabled image, GetImage falls back to
        /// NormalImageMuted, which is then faded to alpha 76.
        /// </summary>
        protected override void RefreshImages()
        {
            if (Volume > 0)
            {
                base.RefreshImages();
                return;
            }
            if (Disabled || !Enabled)
            {
                BackgroundImage = _customDisableBackgroundImageMuted ? DisableBackgroundImageMuted : DpiEx.GetAlphaImage(GetBackgroundImage(), 76);
                Image = _customDisableImageMuted ? DisableImageMuted : DpiEx.GetAlphaImage(GetImage(), 76);
            }
            else
            {
                BackgroundImage = GetBackgroundImage();
                Image = GetImage();
            }
        }
        /// <summary>
        /// Only the exact type draws the design-mode background.
        /// </summary>
        protected override bool CanDrawBackgroundDesignMode() {
            return GetType() == typeof (ImageVolumeButton);
        }
        #endregion
    }
}
