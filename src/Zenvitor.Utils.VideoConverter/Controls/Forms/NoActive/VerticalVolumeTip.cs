/*
 * Volume control that pairs a 0 to 100 vertical track bar with a mute check button on a background
 * form. Each track bar change raises VolumeValueChanged. Unless a mute toggle is running, it also
 * saves the level in btnMute.Tag and sets Muted when the level is 0. Toggling mute saves the level
 * and drops to 0, or restores the saved level; it then raises VolumeMutedChanged and returns focus
 * to the track bar.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Resources.Images;

namespace Zenvitor.Utils.VideoConverter.Controls.Forms.NoActive
{
    public class VerticalVolumeTip : FormWithTriangleBackground
    {
        /// <summary>
        /// Set only while btnMute_CheckedChanged changes the volume. This stops that change from
        /// overwriting the saved level in Tag or toggling Muted again.
        /// </summary>
        private volatile bool _suspressVolumeValueChanged;

        const int MinVolume = 0;
        const int MaxVolume = 100;

        private IContainer components;
        private Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx tableLayoutPanelEx1;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox btnMute;
        private Zenvitor.Utils.VideoConverter.Controls.Custom.VerticalTrackBar trackbar;

        public VerticalVolumeTip()
        {
            InitializeComponent();
            Size = 18.GetScaledSize(MaxVolume);
            // Runs after InitializeComponent has set Opacity to 0.8, so the background form paints
            // with the same alpha.
            BackgroundForm.Transparency = Opacity;
            BackgroundForm.Thickness = DpiEx.GetScaledPadding(12, 10, 12, 20);
        }

        #region Properties

        public int VolumeValue
        {
            get { return trackbar.Value; }
            // Out-of-range values are clamped: 150 becomes 100 and -5 becomes 0.
            set { trackbar.Value = value.Clamp(MinVolume, MaxVolume);}
        }

        [DefaultValue(false)]
        public bool Muted
        {
            get { return btnMute.Checked; }
            set
            {
                if (btnMute.Checked != value)
                {
                    btnMute.Checked = value;
                }
            }
        }
        #endregion


        public event EventHandler VolumeValueChanged;
        public event EventHandler VolumeMutedChanged;

        #region Overridden Methods

        /// <summary>
        /// Unmute pictures are the unchecked state and mute pictures the checked state, so Checked
        /// means muted.
        /// </summary>
        protected override void LoadImages()
        {
            BackgroundForm.Background = Images.ConvertVolumeBackground;
            btnMute.NormalBackgroundImage = Images.ConvertButtonVolumeUnMuteNormal;
            btnMute.HoverBackgroundImage = Images.ConvertButtonVolumeUnMuteHover;
            btnMute.NormalBackgroundImageChecked = Images.ConvertButtonVolumeMuteNormal;
            btnMute.HoverBackgroundImageChecked = Images.ConvertButtonVolumeMuteHover;
        }
        #endregion

        private void trackbar_ValueChanged(object sender, EventArgs e)
        {
            VolumeValueChanged.Raise(this, EventArgs.Empty);
            if (! _suspressVolumeValueChanged)
            {
                btnMute.Tag = VolumeValue;
                // Dragging to 0 marks the control muted, so 0 is the level later restored on
                // unmute.
                Muted = VolumeValue == 0;
            }
        }

        private void btnMute_CheckedChanged(object sender, EventArgs e)
        {
            _suspressVolumeValueChanged = true;
            if (Muted)
            {
                btnMute.Tag = VolumeValue;
                VolumeValue = 0;
            }
            else
            {
                // Restores the level saved in Tag. The designer's initial string "0" converts to
                // 0.
                VolumeValue = Convert.ToInt32(btnMute.Tag);
            }
            _suspressVolumeValueChanged = false;

            VolumeMutedChanged.Raise(this, EventArgs.Empty);
            trackbar.Focus();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.tableLayoutPanelEx1 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.btnMute = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox();
            this.trackbar = new Zenvitor.Utils.VideoConverter.Controls.Custom.VerticalTrackBar();
            this.tableLayoutPanelEx1.SuspendLayout();
            this.SuspendLayout();
            // 
            // BackgroundForm
            // 
            this.BackgroundForm.ClientSize = new System.Drawing.Size(38, 198);
            this.BackgroundForm.Location = new System.Drawing.Point(-3759, 186);
            // 
            // tableLayoutPanelEx1
            // 
            this.tableLayoutPanelEx1.BackColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx1.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx1.CellBorderPen = null;
            this.tableLayoutPanelEx1.ColumnCount = 1;
            this.tableLayoutPanelEx1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx1.Controls.Add(this.btnMute, 0, 1);
            this.tableLayoutPanelEx1.Controls.Add(this.trackbar, 0, 0);
            this.tableLayoutPanelEx1.CursorDefault = null;
            this.tableLayoutPanelEx1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx1.ExStyleTransparent = false;
            this.tableLayoutPanelEx1.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx1.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx1.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelEx1.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelEx1.Name = "tableLayoutPanelEx1";
            this.tableLayoutPanelEx1.RowCount = 2;
            this.tableLayoutPanelEx1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 44F));
            this.tableLayoutPanelEx1.Size = new System.Drawing.Size(38, 198);
            this.tableLayoutPanelEx1.TabIndex = 0;
            // 
            // btnMute
            // 
            this.btnMute.DisableBackgroundImage = null;
            this.btnMute.DisableBackgroundImageChecked = null;
            this.btnMute.DownBackgroundImage = null;
            this.btnMute.DownBackgroundImageChecked = null;
            this.btnMute.HoverBackgroundImage = null;
            this.btnMute.HoverBackgroundImageChecked = null;
            this.btnMute.NormalBackgroundImage = null;
            this.btnMute.NormalBackgroundImageChecked = null;
            this.btnMute.DisableImage = null;
            this.btnMute.DisableImageChecked = null;
            this.btnMute.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnMute.DownImage = null;
            this.btnMute.DownImageChecked = null;
            this.btnMute.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnMute.FlatAppearance.BorderSize = 0;
            this.btnMute.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnMute.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnMute.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            ((System.Windows.Forms.ButtonBase)this.btnMute).FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnMute.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnMute.HoverImage = null;
            this.btnMute.HoverImageChecked = null;
            this.btnMute.ImageTextSpacing = 4;
            this.btnMute.Location = new System.Drawing.Point(2, 162);
            this.btnMute.Margin = new System.Windows.Forms.Padding(2, 8, 2, 4);
            this.btnMute.Name = "btnMute";
            this.btnMute.NormalImage = null;
            this.btnMute.NormalImageChecked = null;
            this.btnMute.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnMute.Size = new System.Drawing.Size(34, 32);
            this.btnMute.TabIndex = 1;
            this.btnMute.Tag = "0";
            this.btnMute.TextChecked = null;
            this.btnMute.TooltipText = null;
            this.btnMute.TooltipTextChecked = null;
            this.btnMute.UseVisualStyleBackColor = false;
            this.btnMute.CheckedChanged += new System.EventHandler(this.btnMute_CheckedChanged);
            // 
            // trackbar
            // 
            this.trackbar.BackColor = System.Drawing.Color.Transparent;
            this.trackbar.Cursor = System.Windows.Forms.Cursors.Hand;
            this.trackbar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.trackbar.Location = new System.Drawing.Point(2, 8);
            this.trackbar.Margin = new System.Windows.Forms.Padding(2, 8, 2, 0);
            this.trackbar.Name = "trackbar";
            this.trackbar.Padding = new System.Windows.Forms.Padding(10, 0, 10, 0);
            this.trackbar.Size = new System.Drawing.Size(34, 146);
            this.trackbar.TabIndex = 0;
            this.trackbar.ValueChanged += new System.EventHandler(this.trackbar_ValueChanged);
            // 
            // VerticalVolumeTip
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(38, 198);
            this.Controls.Add(this.tableLayoutPanelEx1);
            this.Margin = new System.Windows.Forms.Padding(2);
            this.Name = "VerticalVolumeTip";
            this.Opacity = 0.8D;
            this.tableLayoutPanelEx1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
