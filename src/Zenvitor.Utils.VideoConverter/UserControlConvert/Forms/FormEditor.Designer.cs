using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using Zenvitor.CustomTypes;
using Zenvitor.VideoConverter.Resources;
using Zenvitor.Utils.VideoConverter.Component;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Infrastructure;
using Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar;
using Zenvitor.Utils.VideoConverter.Resources;
using Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls.OldStyle;

using TrackBar = Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar;
namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms {
    partial class FormEditor {
        ///<summary>
        /// Required designer variable.
        ///</summary>
        private System.ComponentModel.IContainer components = null;

        ///<summary>
        /// Clean up any resources being used.
        ///</summary>
        ///<param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        ///<summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        ///</summary>
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormEditor));
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack1 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack2 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack3 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient colorLinearGradient1 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient colorLinearGradient2 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient();
            this.pnlBackground = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.pnlTitleBar = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.lblCaption = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.formBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.picIcon = new Zenvitor.Utils.VideoConverter.Controls.Common.PictureBoxEx();
            this.btnMin = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.btnClose = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.chkMax = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox();
            this.tableLayoutPanelEx2 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.pnlPlayerControls = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.drpbtnPlayerVolume = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageVolumeButton();
            this.btnNextVideo = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.btnNext = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.btnPrev = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.chkPlayerStart = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox();
            this.lblPlayerProgress = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.trackPlayerProgress = new Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar();
            this.btnPrevVideo = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.label1 = new System.Windows.Forms.Label();
            this.picPlayer = new Zenvitor.Utils.VideoConverter.Controls.Common.PictureBoxExFFMpeg();
            this.pnlEditor = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.tableLayoutPanelEx1 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.btnCancel = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.btnOK = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.tableLayoutPanelEx4 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.rdbtnSubtitle = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton();
            this.rdbtnWatermark = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton();
            this.rdbtnEffect = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton();
            this.rdbtnAdjust = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton();
            this.rdbtnTrim = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton();
            this.panelEx1 = new Zenvitor.Utils.VideoConverter.Controls.Common.PanelEx();
            this.tabControl = new System.Windows.Forms.TabControl();
            this.tpTrim = new System.Windows.Forms.TabPage();
            this.tableLayoutPanelEx5 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.btnTrimReset = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.btnTrimAddTrim = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.tableLayoutPanelEx6 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.udtimeTrimStop = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxTime();
            this.udtimeTrimStart = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxTime();
            this.lblTrimStart = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.lblTrimStop = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.tableLayoutPanelEx7 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.lblTrimPreferences = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.cmbTrimPreferences = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageComboBox();
            this.chkTrimPlayback = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox();
            this.tpAdjust = new System.Windows.Forms.TabPage();
            this.tableLayoutPanelEx3 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.rpbtnAdjustFlipV = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.rpbtnAdjustFlipH = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.rpbtnAdjustRotateR = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.btnAdjustReset = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.tableLayoutPanelEx9 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.udlongAdjustSynchronize = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxTimeDelay();
            this.lblAdjustSynchronize = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.tableLayoutPanelEx8 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.cmbAdjustAspectRatio = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageComboBox();
            this.lblAdjustAspectRatio = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.chkAdjustCrop = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox();
            this.rpbtnAdjustRotateL = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.pnlHostAdjustCrop = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.btnAdjustCropOK = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.tableLayoutPanelEx15 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.udAdjustTargetY = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.udAdjustTargetH = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.labelEx3 = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.lblAdjustCropSize = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.udAdjustTargetW = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.udAdjustTargetX = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.lblAdjustCropLocation = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.labelEx2 = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.btnAdjustCropReset = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.tpEffect = new System.Windows.Forms.TabPage();
            this.tableLayoutPanelEx10 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.udlongEffectSaturation = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.udlongEffectBrightness = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.udlongEffectContrast = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.udlongEffectVolume = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.trackEffectSaturation = new Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar();
            this.lblEffectSaturation = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.trackEffectBrightness = new Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar();
            this.lblEffectBrightness = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.trackEffectContrast = new Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar();
            this.lblEffectContrast = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.trackEffectVolume = new Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar();
            this.lblEffectVolume = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.trackEffectSpeed = new Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar();
            this.lblEffectSpeed = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.btnEffectReset = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.uddoubleEffectSpeed = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxDouble();
            this.tpWatermark = new System.Windows.Forms.TabPage();
            this.tableLayoutPanelEx11 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.trackWatermarkTransparency = new Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar();
            this.labelEx7 = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.labelEx8 = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.lblWatermarkTransparency = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.tableLayoutPanelEx16 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.udWatermarkY = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.udWatermarkH = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.labelEx1 = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.lblWatermarkSize = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.udWatermarkW = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.udWatermarkX = new Zenvitor.Utils.VideoConverter.Controls.Custom.UpDownBoxLong();
            this.lblWatermarkLocation = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.labelEx6 = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.btnWatermarkReset = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.tableLayoutPanelEx17 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.rpbtnWatermarkMoveDown = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.rpbtnWatermarkMoveUp = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.btnWatermarkAddText = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.btnWatermarkAddImage = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.btnWatermarkRemove = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.panelListWatermark = new Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls.OldStyle.WImageFlowLayoutPanelStartAreaPage();
            this.tpSubtitle = new System.Windows.Forms.TabPage();
            this.tableLayoutPanelEx12 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.cmbSubtitleStyle = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageComboBoxSubtitleStyles();
            this.trackSubtitlePosition = new Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar();
            this.trackSubtitleTransparency = new Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar();
            this.labelEx23 = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.labelEx24 = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.labelEx22 = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.labelEx21 = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.pnlHostSubtitlePosition = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.rdbtnSubtitlePositionBottom = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton();
            this.rdbtnSubtitlePositionMiddle = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton();
            this.rdbtnSubtitlePositionTop = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton();
            this.btnSubtitleSearch = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.lblSubtitle = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.lblSubtitleSearch = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.lblSubtitleStyle = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.lblSubtitleTransparency = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.lblSubtitlePosition = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.btnSubtitleReset = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.tableLayoutPanelEx13 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.cmbSubtitleCharset = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageDropDownButton();
            this.btnSubtitleFontSelect = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.btnSubtitleFileSelect = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.pnlHostSubtitleFile = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.txtSubtitleFile = new Zenvitor.Utils.VideoConverter.Controls.Common.TextBoxEx();
            this.formEditorWatermarkBindingSource = new Zenvitor.Utils.VideoConverter.Component.SyncBindingSource(this.components);
            this.pnlBackground.SuspendLayout();
            this.pnlTitleBar.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.formBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picIcon)).BeginInit();
            this.tableLayoutPanelEx2.SuspendLayout();
            this.pnlPlayerControls.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picPlayer)).BeginInit();
            this.pnlEditor.SuspendLayout();
            this.tableLayoutPanelEx1.SuspendLayout();
            this.tableLayoutPanelEx4.SuspendLayout();
            this.panelEx1.SuspendLayout();
            this.tabControl.SuspendLayout();
            this.tpTrim.SuspendLayout();
            this.tableLayoutPanelEx5.SuspendLayout();
            this.tableLayoutPanelEx6.SuspendLayout();
            this.tableLayoutPanelEx7.SuspendLayout();
            this.tpAdjust.SuspendLayout();
            this.tableLayoutPanelEx3.SuspendLayout();
            this.tableLayoutPanelEx9.SuspendLayout();
            this.tableLayoutPanelEx8.SuspendLayout();
            this.pnlHostAdjustCrop.SuspendLayout();
            this.tableLayoutPanelEx15.SuspendLayout();
            this.tpEffect.SuspendLayout();
            this.tableLayoutPanelEx10.SuspendLayout();
            this.tpWatermark.SuspendLayout();
            this.tableLayoutPanelEx11.SuspendLayout();
            this.tableLayoutPanelEx16.SuspendLayout();
            this.tableLayoutPanelEx17.SuspendLayout();
            this.tpSubtitle.SuspendLayout();
            this.tableLayoutPanelEx12.SuspendLayout();
            this.pnlHostSubtitlePosition.SuspendLayout();
            this.tableLayoutPanelEx13.SuspendLayout();
            this.pnlHostSubtitleFile.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.formEditorWatermarkBindingSource)).BeginInit();
            this.SuspendLayout();
            // 
            // pnlBackground
            // 
            this.pnlBackground.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlBackground.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlBackground.CellBorderPen = null;
            this.pnlBackground.ColumnCount = 2;
            this.pnlBackground.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlBackground.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlBackground.Controls.Add(this.pnlTitleBar, 0, 0);
            this.pnlBackground.Controls.Add(this.tableLayoutPanelEx2, 0, 1);
            this.pnlBackground.Controls.Add(this.pnlEditor, 1, 1);
            this.pnlBackground.CursorDefault = null;
            this.pnlBackground.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlBackground.ExStyleTransparent = false;
            this.pnlBackground.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlBackground.ForeColor = System.Drawing.Color.Transparent;
            this.pnlBackground.Location = new System.Drawing.Point(0, 0);
            this.pnlBackground.Margin = new System.Windows.Forms.Padding(0);
            this.pnlBackground.Name = "pnlBackground";
            this.pnlBackground.RowCount = 2;
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlBackground.Size = new System.Drawing.Size(2277, 1396);
            this.pnlBackground.TabIndex = 0;
            // 
            // pnlTitleBar
            // 
            this.pnlTitleBar.BackColor = System.Drawing.Color.FromArgb(72, 84, 100);
            this.pnlTitleBar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlTitleBar.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlTitleBar.CellBorderPen = null;
            this.pnlTitleBar.ColumnCount = 5;
            this.pnlBackground.SetColumnSpan(this.pnlTitleBar, 2);
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlTitleBar.Controls.Add(this.lblCaption, 1, 0);
            this.pnlTitleBar.Controls.Add(this.picIcon, 0, 0);
            this.pnlTitleBar.Controls.Add(this.btnMin, 2, 0);
            this.pnlTitleBar.Controls.Add(this.btnClose, 4, 0);
            this.pnlTitleBar.Controls.Add(this.chkMax, 3, 0);
            this.pnlTitleBar.CursorDefault = null;
            this.pnlTitleBar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlTitleBar.ExStyleTransparent = false;
            this.pnlTitleBar.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlTitleBar.ForeColor = System.Drawing.Color.Transparent;
            this.pnlTitleBar.Location = new System.Drawing.Point(0, 0);
            this.pnlTitleBar.Margin = new System.Windows.Forms.Padding(0);
            this.pnlTitleBar.Name = "pnlTitleBar";
            this.pnlTitleBar.RowCount = 1;
            this.pnlTitleBar.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlTitleBar.Size = new System.Drawing.Size(2277, 64);
            this.pnlTitleBar.TabIndex = 0;
            // 
            // lblCaption
            // 
            this.lblCaption.AutoEllipsis = true;
            this.lblCaption.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblCaption.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.lblCaption.CursorDefault = null;
            this.lblCaption.DataBindings.Add(new System.Windows.Forms.Binding("Text", this.formBindingSource, "Text", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.lblCaption.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblCaption.ExStyleTransparent = false;
            this.lblCaption.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblCaption.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblCaption.ForeColor = System.Drawing.Color.FromArgb(216, 242, 254);
            this.lblCaption.Location = new System.Drawing.Point(64, 0);
            this.lblCaption.Margin = new System.Windows.Forms.Padding(0);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(2021, 64);
            this.lblCaption.TabIndex = 0;
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // formBindingSource
            // 
            this.formBindingSource.DataSource = this;
            this.formBindingSource.Position = 0;
            // 
            // picIcon
            // 
            this.picIcon.BackColor = System.Drawing.Color.Transparent;
            this.picIcon.DataBindings.Add(new System.Windows.Forms.Binding("Enabled", this.formBindingSource, "ShowIcon", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.picIcon.DataBindings.Add(new System.Windows.Forms.Binding("Visible", this.formBindingSource, "ShowIcon", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.picIcon.Dock = System.Windows.Forms.DockStyle.Fill;
            this.picIcon.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.picIcon.Image = null;
            this.picIcon.Location = new System.Drawing.Point(0, 0);
            this.picIcon.Margin = new System.Windows.Forms.Padding(0);
            this.picIcon.Name = "picIcon";
            this.picIcon.Size = new System.Drawing.Size(64, 64);
            this.picIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.picIcon.TabIndex = 0;
            this.picIcon.TabStop = false;
            this.picIcon.Click += new System.EventHandler(this.picIcon_Click);
            // 
            // btnMin
            // 
            this.btnMin.BackColor = System.Drawing.Color.Empty;
            this.btnMin.BorderColor = System.Drawing.Color.Empty;
            this.btnMin.DataBindings.Add(new System.Windows.Forms.Binding("Enabled", this.formBindingSource, "MinimizeBox", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.btnMin.DataBindings.Add(new System.Windows.Forms.Binding("Visible", this.formBindingSource, "MinimizeBox", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.btnMin.DisableBackgroundImage = null;
            this.btnMin.DisableImage = null;
            this.btnMin.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnMin.DownBackgroundImage = null;
            this.btnMin.DownImage = null;
            this.btnMin.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnMin.FlatAppearance.BorderSize = 0;
            this.btnMin.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnMin.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnMin.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnMin.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnMin.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnMin.HoverBackgroundImage = null;
            this.btnMin.HoverImage = null;
            this.btnMin.ImageTextSpacing = 4;
            this.btnMin.Location = new System.Drawing.Point(2085, 0);
            this.btnMin.Margin = new System.Windows.Forms.Padding(0);
            this.btnMin.Name = "btnMin";
            this.btnMin.NormalBackgroundImage = null;
            this.btnMin.NormalImage = null;
            this.btnMin.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnMin.Size = new System.Drawing.Size(64, 64);
            this.btnMin.TabIndex = 1;
            this.btnMin.TooltipText = null;
            this.btnMin.UseVisualStyleBackColor = false;
            this.btnMin.Click += new System.EventHandler(this.btnMin_Click);
            // 
            // btnClose
            // 
            this.btnClose.BackColor = System.Drawing.Color.Empty;
            this.btnClose.BorderColor = System.Drawing.Color.Empty;
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.DisableBackgroundImage = null;
            this.btnClose.DisableImage = null;
            this.btnClose.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnClose.DownBackgroundImage = null;
            this.btnClose.DownImage = null;
            this.btnClose.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnClose.FlatAppearance.BorderSize = 0;
            this.btnClose.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnClose.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnClose.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnClose.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnClose.HoverBackgroundImage = null;
            this.btnClose.HoverImage = null;
            this.btnClose.ImageTextSpacing = 4;
            this.btnClose.Location = new System.Drawing.Point(2213, 0);
            this.btnClose.Margin = new System.Windows.Forms.Padding(0);
            this.btnClose.Name = "btnClose";
            this.btnClose.NormalBackgroundImage = null;
            this.btnClose.NormalImage = null;
            this.btnClose.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnClose.Size = new System.Drawing.Size(64, 64);
            this.btnClose.TabIndex = 3;
            this.btnClose.TooltipText = null;
            this.btnClose.UseVisualStyleBackColor = false;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // chkMax
            // 
            this.chkMax.BackColor = System.Drawing.Color.Empty;
            this.chkMax.BorderColor = System.Drawing.Color.Empty;
            this.chkMax.DataBindings.Add(new System.Windows.Forms.Binding("Enabled", this.formBindingSource, "MaximizeBox", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.chkMax.DataBindings.Add(new System.Windows.Forms.Binding("Visible", this.formBindingSource, "MaximizeBox", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.chkMax.DisableBackgroundImage = null;
            this.chkMax.DisableBackgroundImageChecked = null;
            this.chkMax.DisableImage = null;
            this.chkMax.DisableImageChecked = null;
            this.chkMax.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chkMax.DownBackgroundImage = null;
            this.chkMax.DownBackgroundImageChecked = null;
            this.chkMax.DownImage = null;
            this.chkMax.DownImageChecked = null;
            this.chkMax.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.chkMax.FlatAppearance.BorderSize = 0;
            this.chkMax.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.chkMax.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.chkMax.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.chkMax.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chkMax.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.chkMax.HoverBackgroundImage = null;
            this.chkMax.HoverBackgroundImageChecked = null;
            this.chkMax.HoverImage = null;
            this.chkMax.HoverImageChecked = null;
            this.chkMax.ImageTextSpacing = 4;
            this.chkMax.Location = new System.Drawing.Point(2149, 0);
            this.chkMax.Margin = new System.Windows.Forms.Padding(0);
            this.chkMax.Name = "chkMax";
            this.chkMax.NormalBackgroundImage = null;
            this.chkMax.NormalBackgroundImageChecked = null;
            this.chkMax.NormalImage = null;
            this.chkMax.NormalImageChecked = null;
            this.chkMax.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.chkMax.Size = new System.Drawing.Size(64, 64);
            this.chkMax.TabIndex = 2;
            this.chkMax.TextChecked = null;
            this.chkMax.TooltipText = null;
            this.chkMax.TooltipTextChecked = null;
            this.chkMax.UseVisualStyleBackColor = false;
            this.chkMax.CheckedChanged += new System.EventHandler(this.chkMax_CheckedChanged);
            // 
            // tableLayoutPanelEx2
            // 
            this.tableLayoutPanelEx2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx2.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx2.CellBorderPen = null;
            this.tableLayoutPanelEx2.ColumnCount = 1;
            this.tableLayoutPanelEx2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx2.Controls.Add(this.pnlPlayerControls, 0, 1);
            this.tableLayoutPanelEx2.Controls.Add(this.picPlayer, 0, 0);
            this.tableLayoutPanelEx2.CursorDefault = null;
            this.tableLayoutPanelEx2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx2.ExStyleTransparent = false;
            this.tableLayoutPanelEx2.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx2.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx2.Location = new System.Drawing.Point(0, 64);
            this.tableLayoutPanelEx2.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelEx2.Name = "tableLayoutPanelEx2";
            this.tableLayoutPanelEx2.RowCount = 2;
            this.tableLayoutPanelEx2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx2.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx2.Size = new System.Drawing.Size(1577, 1332);
            this.tableLayoutPanelEx2.TabIndex = 1;
            // 
            // pnlPlayerControls
            // 
            this.pnlPlayerControls.BackColor = System.Drawing.Color.FromArgb(34, 39, 46);
            this.pnlPlayerControls.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlPlayerControls.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlPlayerControls.CellBorderPen = null;
            this.pnlPlayerControls.ColumnCount = 9;
            this.pnlPlayerControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlPlayerControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pnlPlayerControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.pnlPlayerControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.pnlPlayerControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.pnlPlayerControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.pnlPlayerControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.pnlPlayerControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pnlPlayerControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlPlayerControls.Controls.Add(this.drpbtnPlayerVolume, 8, 0);
            this.pnlPlayerControls.Controls.Add(this.btnNextVideo, 6, 2);
            this.pnlPlayerControls.Controls.Add(this.btnNext, 5, 2);
            this.pnlPlayerControls.Controls.Add(this.btnPrev, 3, 2);
            this.pnlPlayerControls.Controls.Add(this.chkPlayerStart, 4, 2);
            this.pnlPlayerControls.Controls.Add(this.lblPlayerProgress, 0, 1);
            this.pnlPlayerControls.Controls.Add(this.trackPlayerProgress, 0, 0);
            this.pnlPlayerControls.Controls.Add(this.btnPrevVideo, 2, 2);
            this.pnlPlayerControls.Controls.Add(this.label1, 0, 2);
            this.pnlPlayerControls.CursorDefault = null;
            this.pnlPlayerControls.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlPlayerControls.ExStyleTransparent = false;
            this.pnlPlayerControls.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlPlayerControls.ForeColor = System.Drawing.Color.Transparent;
            this.pnlPlayerControls.Location = new System.Drawing.Point(0, 1124);
            this.pnlPlayerControls.Margin = new System.Windows.Forms.Padding(0);
            this.pnlPlayerControls.Name = "pnlPlayerControls";
            this.pnlPlayerControls.Padding = new System.Windows.Forms.Padding(16, 4, 16, 12);
            this.pnlPlayerControls.RowCount = 3;
            this.pnlPlayerControls.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlPlayerControls.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlPlayerControls.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlPlayerControls.Size = new System.Drawing.Size(1577, 208);
            this.pnlPlayerControls.TabIndex = 0;
            // 
            // drpbtnPlayerVolume
            // 
            this.drpbtnPlayerVolume.BackColor = System.Drawing.Color.Empty;
            this.drpbtnPlayerVolume.BorderColor = System.Drawing.Color.Empty;
            this.drpbtnPlayerVolume.DisableBackgroundImage = null;
            this.drpbtnPlayerVolume.DisableBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.DisableBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.DisableDropDownButtonImage = null;
            this.drpbtnPlayerVolume.DisableDropDownButtonImageChecked = null;
            this.drpbtnPlayerVolume.DisableImage = null;
            this.drpbtnPlayerVolume.DisableImageChecked = null;
            this.drpbtnPlayerVolume.DisableImageMuted = null;
            this.drpbtnPlayerVolume.Dock = System.Windows.Forms.DockStyle.Fill;
            this.drpbtnPlayerVolume.DownBackgroundImage = null;
            this.drpbtnPlayerVolume.DownBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.DownBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.DownDropDownButtonImage = null;
            this.drpbtnPlayerVolume.DownImage = null;
            this.drpbtnPlayerVolume.DownImageChecked = null;
            this.drpbtnPlayerVolume.DownImageMuted = null;
            this.drpbtnPlayerVolume.DropDownButtonWidth = 0F;
            this.drpbtnPlayerVolume.DropDownMenu = null;
            this.drpbtnPlayerVolume.DropDownPosition = new System.Drawing.Point(0, 0);
            this.drpbtnPlayerVolume.DropDownSource = null;
            this.drpbtnPlayerVolume.DropDownTriangleHeight = 0F;
            this.drpbtnPlayerVolume.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.drpbtnPlayerVolume.FlatAppearance.BorderSize = 0;
            this.drpbtnPlayerVolume.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.drpbtnPlayerVolume.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.drpbtnPlayerVolume.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.drpbtnPlayerVolume.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.drpbtnPlayerVolume.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.drpbtnPlayerVolume.HoverBackgroundImage = null;
            this.drpbtnPlayerVolume.HoverBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.HoverBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.HoverDropDownButtonImage = null;
            this.drpbtnPlayerVolume.HoverImage = null;
            this.drpbtnPlayerVolume.HoverImageChecked = null;
            this.drpbtnPlayerVolume.HoverImageMuted = null;
            this.drpbtnPlayerVolume.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.drpbtnPlayerVolume.ImageTextSpacing = 4;
            this.drpbtnPlayerVolume.Location = new System.Drawing.Point(1500, 6);
            this.drpbtnPlayerVolume.Margin = new System.Windows.Forms.Padding(0, 2, 0, 2);
            this.drpbtnPlayerVolume.Name = "drpbtnPlayerVolume";
            this.drpbtnPlayerVolume.NormalBackgroundImage = null;
            this.drpbtnPlayerVolume.NormalBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.NormalBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.NormalDropDownButtonImage = null;
            this.drpbtnPlayerVolume.NormalDropDownButtonImageChecked = null;
            this.drpbtnPlayerVolume.NormalImage = null;
            this.drpbtnPlayerVolume.NormalImageChecked = null;
            this.drpbtnPlayerVolume.NormalImageMuted = null;
            this.drpbtnPlayerVolume.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.drpbtnPlayerVolume.SeparatorLineColor = System.Drawing.SystemColors.ControlDarkDark;
            this.drpbtnPlayerVolume.Size = new System.Drawing.Size(61, 60);
            this.drpbtnPlayerVolume.TabIndex = 1;
            this.drpbtnPlayerVolume.TextChecked = null;
            this.drpbtnPlayerVolume.TooltipText = null;
            this.drpbtnPlayerVolume.TooltipTextChecked = null;
            this.drpbtnPlayerVolume.UseVisualStyleBackColor = false;
            this.drpbtnPlayerVolume.Volume = 0;
            // 
            // btnNextVideo
            // 
            this.btnNextVideo.BackColor = System.Drawing.Color.Empty;
            this.btnNextVideo.BorderColor = System.Drawing.Color.Empty;
            this.btnNextVideo.DisableBackgroundImage = null;
            this.btnNextVideo.DisableImage = null;
            this.btnNextVideo.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnNextVideo.DownBackgroundImage = null;
            this.btnNextVideo.DownImage = null;
            this.btnNextVideo.Enabled = false;
            this.btnNextVideo.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnNextVideo.FlatAppearance.BorderSize = 0;
            this.btnNextVideo.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnNextVideo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnNextVideo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnNextVideo.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnNextVideo.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnNextVideo.HoverBackgroundImage = null;
            this.btnNextVideo.HoverImage = null;
            this.btnNextVideo.Location = new System.Drawing.Point(878, 126);
            this.btnNextVideo.Margin = new System.Windows.Forms.Padding(0);
            this.btnNextVideo.Name = "btnNextVideo";
            this.btnNextVideo.NormalBackgroundImage = null;
            this.btnNextVideo.NormalImage = null;
            this.btnNextVideo.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnNextVideo.Size = new System.Drawing.Size(60, 70);
            this.btnNextVideo.TabIndex = 7;
            this.btnNextVideo.TooltipText = null;
            this.btnNextVideo.UseVisualStyleBackColor = false;
            this.btnNextVideo.Visible = false;
            // 
            // btnNext
            // 
            this.btnNext.BackColor = System.Drawing.Color.Empty;
            this.btnNext.BorderColor = System.Drawing.Color.Empty;
            this.btnNext.DisableBackgroundImage = null;
            this.btnNext.DisableImage = null;
            this.btnNext.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnNext.DownBackgroundImage = null;
            this.btnNext.DownImage = null;
            this.btnNext.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnNext.FlatAppearance.BorderSize = 0;
            this.btnNext.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnNext.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnNext.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnNext.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnNext.HoverBackgroundImage = null;
            this.btnNext.HoverImage = null;
            this.btnNext.Location = new System.Drawing.Point(818, 126);
            this.btnNext.Margin = new System.Windows.Forms.Padding(0);
            this.btnNext.Name = "btnNext";
            this.btnNext.NormalBackgroundImage = null;
            this.btnNext.NormalImage = null;
            this.btnNext.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnNext.Size = new System.Drawing.Size(60, 70);
            this.btnNext.TabIndex = 6;
            this.btnNext.TooltipText = null;
            this.btnNext.UseVisualStyleBackColor = false;
            // 
            // btnPrev
            // 
            this.btnPrev.BackColor = System.Drawing.Color.Empty;
            this.btnPrev.BorderColor = System.Drawing.Color.Empty;
            this.btnPrev.DisableBackgroundImage = null;
            this.btnPrev.DisableImage = null;
            this.btnPrev.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnPrev.DownBackgroundImage = null;
            this.btnPrev.DownImage = null;
            this.btnPrev.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnPrev.FlatAppearance.BorderSize = 0;
            this.btnPrev.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnPrev.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnPrev.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnPrev.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPrev.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnPrev.HoverBackgroundImage = null;
            this.btnPrev.HoverImage = null;
            this.btnPrev.Location = new System.Drawing.Point(698, 126);
            this.btnPrev.Margin = new System.Windows.Forms.Padding(0);
            this.btnPrev.Name = "btnPrev";
            this.btnPrev.NormalBackgroundImage = null;
            this.btnPrev.NormalImage = null;
            this.btnPrev.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnPrev.Size = new System.Drawing.Size(60, 70);
            this.btnPrev.TabIndex = 4;
            this.btnPrev.TooltipText = null;
            this.btnPrev.UseVisualStyleBackColor = false;
            // 
            // chkPlayerStart
            // 
            this.chkPlayerStart.BackColor = System.Drawing.Color.Empty;
            this.chkPlayerStart.BorderColor = System.Drawing.Color.Empty;
            this.chkPlayerStart.DisableBackgroundImage = null;
            this.chkPlayerStart.DisableBackgroundImageChecked = null;
            this.chkPlayerStart.DisableImage = null;
            this.chkPlayerStart.DisableImageChecked = null;
            this.chkPlayerStart.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chkPlayerStart.DownBackgroundImage = null;
            this.chkPlayerStart.DownBackgroundImageChecked = null;
            this.chkPlayerStart.DownImage = null;
            this.chkPlayerStart.DownImageChecked = null;
            this.chkPlayerStart.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.chkPlayerStart.FlatAppearance.BorderSize = 0;
            this.chkPlayerStart.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.chkPlayerStart.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.chkPlayerStart.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.chkPlayerStart.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chkPlayerStart.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.chkPlayerStart.HoverBackgroundImage = null;
            this.chkPlayerStart.HoverBackgroundImageChecked = null;
            this.chkPlayerStart.HoverImage = null;
            this.chkPlayerStart.HoverImageChecked = null;
            this.chkPlayerStart.ImageTextSpacing = 4;
            this.chkPlayerStart.Location = new System.Drawing.Point(758, 126);
            this.chkPlayerStart.Margin = new System.Windows.Forms.Padding(0);
            this.chkPlayerStart.Name = "chkPlayerStart";
            this.chkPlayerStart.NormalBackgroundImage = null;
            this.chkPlayerStart.NormalBackgroundImageChecked = null;
            this.chkPlayerStart.NormalImage = null;
            this.chkPlayerStart.NormalImageChecked = null;
            this.chkPlayerStart.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.chkPlayerStart.Size = new System.Drawing.Size(60, 70);
            this.chkPlayerStart.TabIndex = 5;
            this.chkPlayerStart.TextChecked = null;
            this.chkPlayerStart.TooltipText = null;
            this.chkPlayerStart.TooltipTextChecked = null;
            this.chkPlayerStart.UseVisualStyleBackColor = false;
            // 
            // lblPlayerProgress
            // 
            this.lblPlayerProgress.AutoSize = true;
            this.lblPlayerProgress.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblPlayerProgress.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlPlayerControls.SetColumnSpan(this.lblPlayerProgress, 9);
            this.lblPlayerProgress.CursorDefault = null;
            this.lblPlayerProgress.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblPlayerProgress.ExStyleTransparent = false;
            this.lblPlayerProgress.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblPlayerProgress.Font = new System.Drawing.Font("Microsoft YaHei UI", 8.25F);
            this.lblPlayerProgress.ForeColor = System.Drawing.Color.FromArgb(205, 207, 210);
            this.lblPlayerProgress.Location = new System.Drawing.Point(16, 76);
            this.lblPlayerProgress.Margin = new System.Windows.Forms.Padding(0, 8, 0, 16);
            this.lblPlayerProgress.Name = "lblPlayerProgress";
            this.lblPlayerProgress.Size = new System.Drawing.Size(1545, 34);
            this.lblPlayerProgress.TabIndex = 2;
            this.lblPlayerProgress.Text = "00:00:00 / 00:00:00";
            this.lblPlayerProgress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // trackPlayerProgress
            // 
            this.trackPlayerProgress.BackColor = System.Drawing.Color.Transparent;
            this.trackPlayerProgress.ClipRangeHigh = ((long)(0));
            this.trackPlayerProgress.ClipRangeImageHigh = ((System.Drawing.Image)(resources.GetObject("trackPlayerProgress.ClipRangeImageHigh")));
            this.trackPlayerProgress.ClipRangeImageLow = ((System.Drawing.Image)(resources.GetObject("trackPlayerProgress.ClipRangeImageLow")));
            this.trackPlayerProgress.ClipRangeLow = ((long)(0));
            colorPack1.Border = System.Drawing.Color.Transparent;
            colorPack1.Face = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack1.Highlight = System.Drawing.Color.White;
            this.trackPlayerProgress.ColorDown = colorPack1;
            colorPack2.Border = System.Drawing.Color.Transparent;
            colorPack2.Face = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack2.Highlight = System.Drawing.Color.White;
            this.trackPlayerProgress.ColorHover = colorPack2;
            colorPack3.Border = System.Drawing.Color.Transparent;
            colorPack3.Face = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack3.Highlight = System.Drawing.Color.White;
            this.trackPlayerProgress.ColorUp = colorPack3;
            this.pnlPlayerControls.SetColumnSpan(this.trackPlayerProgress, 8);
            this.trackPlayerProgress.Dock = System.Windows.Forms.DockStyle.Fill;
            this.trackPlayerProgress.EnableClipRanges = false;
            this.trackPlayerProgress.FloatValue = false;
            this.trackPlayerProgress.FloatValueFont = new System.Drawing.Font("Microsoft YaHei UI", 8F, System.Drawing.FontStyle.Bold);
            this.trackPlayerProgress.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.trackPlayerProgress.IsKeepSections = true;
            this.trackPlayerProgress.JumpToMouse = true;
            this.trackPlayerProgress.Label = null;
            this.trackPlayerProgress.LabelFont = new System.Drawing.Font("Microsoft YaHei UI", 12F, System.Drawing.FontStyle.Bold);
            this.trackPlayerProgress.Location = new System.Drawing.Point(24, 4);
            this.trackPlayerProgress.Margin = new System.Windows.Forms.Padding(8, 0, 16, 0);
            this.trackPlayerProgress.Name = "trackPlayerProgress";
            this.trackPlayerProgress.ShowFocus = false;
            this.trackPlayerProgress.Size = new System.Drawing.Size(1460, 64);
            colorLinearGradient1.ColorA = System.Drawing.Color.FromArgb(((int)(((byte)(81)))), ((int)(((byte)(81)))), ((int)(((byte)(85)))));
            colorLinearGradient1.ColorB = System.Drawing.Color.FromArgb(((int)(((byte)(81)))), ((int)(((byte)(81)))), ((int)(((byte)(85)))));
            this.trackPlayerProgress.SliderColorHigh = colorLinearGradient1;
            colorLinearGradient2.ColorA = System.Drawing.Color.FromArgb(((int)(((byte)(99)))), ((int)(((byte)(168)))), ((int)(((byte)(235)))));
            colorLinearGradient2.ColorB = System.Drawing.Color.FromArgb(((int)(((byte)(99)))), ((int)(((byte)(168)))), ((int)(((byte)(235)))));
            this.trackPlayerProgress.SliderColorLow = colorLinearGradient2;
            this.trackPlayerProgress.SliderHighlightPt = ((System.Drawing.PointF)(resources.GetObject("trackPlayerProgress.SliderHighlightPt")));
            this.trackPlayerProgress.SliderIndentAdjust = -4;
            this.trackPlayerProgress.SliderSize = new System.Drawing.Size(20, 20);
            this.trackPlayerProgress.SliderWidthHigh = 1F;
            this.trackPlayerProgress.SliderWidthLow = 1F;
            this.trackPlayerProgress.TabIndex = 0;
            this.trackPlayerProgress.ThumbImage = null;
            this.trackPlayerProgress.TickThickness = 1F;
            this.trackPlayerProgress.TrackImageHigh = null;
            this.trackPlayerProgress.TrackImageLow = null;
            this.trackPlayerProgress.TrackScaleRectangle = new System.Drawing.Rectangle(0, 0, 0, 0);
            this.trackPlayerProgress.UpDownShow = false;
            this.trackPlayerProgress.Value = 100;
            this.trackPlayerProgress.ValueAdjusted = 100F;
            this.trackPlayerProgress.ValueBoxFont = new System.Drawing.Font("Microsoft YaHei UI", 8.25F);
            this.trackPlayerProgress.ValueDivisor = Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.gTrackBar.eValueDivisor.e1;
            this.trackPlayerProgress.ValueStrFormat = null;
            // 
            // btnPrevVideo
            // 
            this.btnPrevVideo.BackColor = System.Drawing.Color.Empty;
            this.btnPrevVideo.BorderColor = System.Drawing.Color.Empty;
            this.btnPrevVideo.DisableBackgroundImage = null;
            this.btnPrevVideo.DisableImage = null;
            this.btnPrevVideo.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnPrevVideo.DownBackgroundImage = null;
            this.btnPrevVideo.DownImage = null;
            this.btnPrevVideo.Enabled = false;
            this.btnPrevVideo.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnPrevVideo.FlatAppearance.BorderSize = 0;
            this.btnPrevVideo.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnPrevVideo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnPrevVideo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnPrevVideo.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPrevVideo.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnPrevVideo.HoverBackgroundImage = null;
            this.btnPrevVideo.HoverImage = null;
            this.btnPrevVideo.Location = new System.Drawing.Point(638, 126);
            this.btnPrevVideo.Margin = new System.Windows.Forms.Padding(0);
            this.btnPrevVideo.Name = "btnPrevVideo";
            this.btnPrevVideo.NormalBackgroundImage = null;
            this.btnPrevVideo.NormalImage = null;
            this.btnPrevVideo.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnPrevVideo.Size = new System.Drawing.Size(60, 70);
            this.btnPrevVideo.TabIndex = 3;
            this.btnPrevVideo.TooltipText = null;
            this.btnPrevVideo.UseVisualStyleBackColor = false;
            this.btnPrevVideo.Visible = false;
            // 
            // label1
            // 
            this.label1.Enabled = false;
            this.label1.Location = new System.Drawing.Point(16, 126);
            this.label1.Margin = new System.Windows.Forms.Padding(0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(60, 4);
            this.label1.TabIndex = 8;
            // 
            // picPlayer
            // 
            this.picPlayer.BackColor = System.Drawing.Color.Black;
            this.picPlayer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.picPlayer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.picPlayer.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.picPlayer.Image = null;
            this.picPlayer.Location = new System.Drawing.Point(0, 0);
            this.picPlayer.Margin = new System.Windows.Forms.Padding(0);
            this.picPlayer.Name = "picPlayer";
            this.picPlayer.PaddingExtra = new System.Windows.Forms.Padding(0);
            this.picPlayer.Size = new System.Drawing.Size(1577, 1124);
            this.picPlayer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.picPlayer.TabIndex = 2;
            this.picPlayer.TabStop = false;
            // 
            // pnlEditor
            // 
            this.pnlEditor.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlEditor.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlEditor.CellBorderPen = null;
            this.pnlEditor.ColumnCount = 1;
            this.pnlEditor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlEditor.Controls.Add(this.tableLayoutPanelEx1, 0, 2);
            this.pnlEditor.Controls.Add(this.tableLayoutPanelEx4, 0, 0);
            this.pnlEditor.Controls.Add(this.panelEx1, 0, 1);
            this.pnlEditor.CursorDefault = null;
            this.pnlEditor.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlEditor.ExStyleTransparent = false;
            this.pnlEditor.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlEditor.ForeColor = System.Drawing.Color.Transparent;
            this.pnlEditor.Location = new System.Drawing.Point(1577, 64);
            this.pnlEditor.Margin = new System.Windows.Forms.Padding(0);
            this.pnlEditor.Name = "pnlEditor";
            this.pnlEditor.RowCount = 3;
            this.pnlEditor.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlEditor.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlEditor.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlEditor.Size = new System.Drawing.Size(700, 1332);
            this.pnlEditor.TabIndex = 2;
            // 
            // tableLayoutPanelEx1
            // 
            this.tableLayoutPanelEx1.AutoSize = true;
            this.tableLayoutPanelEx1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx1.BorderColor = System.Drawing.Color.FromArgb(72, 84, 100);
            this.tableLayoutPanelEx1.BorderSides = System.Windows.Forms.AnchorStyles.Top;
            this.tableLayoutPanelEx1.CellBorderPen = null;
            this.tableLayoutPanelEx1.ColumnCount = 3;
            this.tableLayoutPanelEx1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx1.Controls.Add(this.btnCancel, 2, 0);
            this.tableLayoutPanelEx1.Controls.Add(this.btnOK, 1, 0);
            this.tableLayoutPanelEx1.CursorDefault = null;
            this.tableLayoutPanelEx1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx1.ExStyleTransparent = false;
            this.tableLayoutPanelEx1.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx1.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx1.Location = new System.Drawing.Point(0, 1240);
            this.tableLayoutPanelEx1.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelEx1.Name = "tableLayoutPanelEx1";
            this.tableLayoutPanelEx1.RowCount = 1;
            this.tableLayoutPanelEx1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx1.Size = new System.Drawing.Size(700, 92);
            this.tableLayoutPanelEx1.TabIndex = 2;
            // 
            // btnCancel
            // 
            this.btnCancel.AutoEllipsis = false;
            this.btnCancel.AutoSize = true;
            this.btnCancel.BackColor = System.Drawing.Color.White;
            this.btnCancel.BorderColor = System.Drawing.Color.FromArgb(214, 221, 229);
            this.btnCancel.BorderThickness = 1;
            this.btnCancel.CornerRadius = new Zenvitor.CustomTypes.ArcRadiusF(6F);
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.DisableBackColor = System.Drawing.Color.FromArgb(128, 243, 247, 250);
            this.btnCancel.DisableBackgroundImage = null;
            this.btnCancel.DisableBorderColor = System.Drawing.Color.FromArgb(128, 214, 221, 229);
            this.btnCancel.DisableForeColor = System.Drawing.Color.FromArgb(128, 85, 102, 118);
            this.btnCancel.DisableImage = null;
            this.btnCancel.Dock = System.Windows.Forms.DockStyle.Top;
            this.btnCancel.DownBackColor = System.Drawing.Color.FromArgb(85, 102, 118);
            this.btnCancel.DownBackgroundImage = null;
            this.btnCancel.DownBorderColor = System.Drawing.Color.FromArgb(85, 102, 118);
            this.btnCancel.DownForeColor = System.Drawing.Color.White;
            this.btnCancel.DownImage = null;
            this.btnCancel.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnCancel.FlatAppearance.BorderSize = 0;
            this.btnCancel.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnCancel.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnCancel.ForeColor = System.Drawing.Color.FromArgb(85, 102, 118);
            this.btnCancel.HoverBackColor = System.Drawing.Color.FromArgb(214, 221, 229);
            this.btnCancel.HoverBackgroundImage = null;
            this.btnCancel.HoverImage = null;
            this.btnCancel.ImageTextSpacing = 4;
            this.btnCancel.Location = new System.Drawing.Point(464, 16);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(16, 16, 40, 16);
            this.btnCancel.MinimumSize = new System.Drawing.Size(192, 56);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.NormalBackColor = System.Drawing.Color.White;
            this.btnCancel.NormalBackgroundImage = null;
            this.btnCancel.NormalBorderColor = System.Drawing.Color.FromArgb(214, 221, 229);
            this.btnCancel.NormalForeColor = System.Drawing.Color.FromArgb(85, 102, 118);
            this.btnCancel.NormalImage = null;
            this.btnCancel.Padding = new System.Windows.Forms.Padding(8, 4, 8, 4);
            this.btnCancel.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnCancel.Size = new System.Drawing.Size(196, 60);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.TooltipText = null;
            this.btnCancel.UseVisualStyleBackColor = false;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.AutoEllipsis = false;
            this.InitializeComponentPart2();
            this.InitializeComponentPart3();
            this.InitializeComponentPart4();
            this.InitializeComponentPart5();
            this.InitializeComponentPart6();
        }
        #endregion

    }

}
