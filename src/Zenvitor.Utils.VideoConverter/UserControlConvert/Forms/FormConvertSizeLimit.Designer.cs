using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Custom;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    partial class FormConvertSizeLimit
    {
        private System.ComponentModel.IContainer components = null;
        private TableLayoutPanelEx pnlBackground;
        private TableLayoutPanelEx pnlTitleBar;
        private LabelEx lblCaption;
        private PictureBoxEx picIcon;
        private ImageButton btnMin;
        private ImageButton btnClose;
        private ImageCheckBox chkMax;
        private System.Windows.Forms.BindingSource formBindingSource;
        private TableLayoutPanelEx tableLayoutPanelEx1;
        private ImageButton btnCancel;
        private ImageButton btnOK;
        private TableLayoutPanelEx tableLayoutPanelEx2;
        private ImageRadioButton rdbtnAuto;
        private ImageRadioButton rdbtnCustom;
        private TableLayoutPanelEx pnlHostCustomSize;
        private LabelEx lblCustomSize;
        private UpDownBoxDouble udCustomSize;

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.pnlBackground = new Controls.Common.TableLayoutPanelEx();
            this.pnlTitleBar = new Controls.Common.TableLayoutPanelEx();
            this.lblCaption = new Controls.Common.LabelEx();
            this.formBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.picIcon = new Controls.Common.PictureBoxEx();
            this.btnMin = new Controls.Common.ImageButton();
            this.btnClose = new Controls.Common.ImageButton();
            this.chkMax = new Controls.Common.ImageCheckBox();
            this.tableLayoutPanelEx1 = new Controls.Common.TableLayoutPanelEx();
            this.btnCancel = new Controls.Common.ImageButton();
            this.btnOK = new Controls.Common.ImageButton();
            this.tableLayoutPanelEx2 = new Controls.Common.TableLayoutPanelEx();
            this.pnlHostCustomSize = new Controls.Common.TableLayoutPanelEx();
            this.lblCustomSize = new Controls.Common.LabelEx();
            this.udCustomSize = new UpDownBoxDouble();
            this.rdbtnCustom = new Controls.Common.ImageRadioButton();
            this.rdbtnAuto = new Controls.Common.ImageRadioButton();
            this.pnlBackground.SuspendLayout();
            this.pnlTitleBar.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.formBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picIcon)).BeginInit();
            this.tableLayoutPanelEx1.SuspendLayout();
            this.tableLayoutPanelEx2.SuspendLayout();
            this.pnlHostCustomSize.SuspendLayout();
            this.SuspendLayout();
            // 
            // pnlBackground
            // 
            this.pnlBackground.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlBackground.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlBackground.CellBorderPen = null;
            this.pnlBackground.ColumnCount = 1;
            this.pnlBackground.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlBackground.Controls.Add(this.pnlTitleBar, 0, 0);
            this.pnlBackground.Controls.Add(this.tableLayoutPanelEx1, 0, 2);
            this.pnlBackground.Controls.Add(this.tableLayoutPanelEx2, 0, 1);
            this.pnlBackground.CursorDefault = null;
            this.pnlBackground.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlBackground.ExStyleTransparent = false;
            this.pnlBackground.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlBackground.ForeColor = System.Drawing.Color.Transparent;
            this.pnlBackground.Location = new System.Drawing.Point(0, 0);
            this.pnlBackground.Margin = new System.Windows.Forms.Padding(0);
            this.pnlBackground.Name = "pnlBackground";
            this.pnlBackground.RowCount = 3;
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.pnlBackground.Size = new System.Drawing.Size(790, 311);
            this.pnlBackground.TabIndex = 0;
            // 
            // pnlTitleBar
            // 
            this.pnlTitleBar.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(72)))), ((int)(((byte)(84)))), ((int)(((byte)(100)))));
            this.pnlTitleBar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlTitleBar.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlTitleBar.CellBorderPen = null;
            this.pnlTitleBar.ColumnCount = 5;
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
            this.pnlTitleBar.Size = new System.Drawing.Size(790, 64);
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
            this.lblCaption.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(216)))), ((int)(((byte)(242)))), ((int)(((byte)(254)))));
            this.lblCaption.Location = new System.Drawing.Point(64, 0);
            this.lblCaption.Margin = new System.Windows.Forms.Padding(0);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(534, 64);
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
            this.btnMin.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.btnMin.FlatAppearance.BorderSize = 0;
            this.btnMin.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnMin.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnMin.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnMin.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnMin.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnMin.HoverBackgroundImage = null;
            this.btnMin.HoverImage = null;
            this.btnMin.ImageTextSpacing = 4;
            this.btnMin.Location = new System.Drawing.Point(598, 0);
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
            this.btnClose.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.btnClose.FlatAppearance.BorderSize = 0;
            this.btnClose.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnClose.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnClose.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnClose.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnClose.HoverBackgroundImage = null;
            this.btnClose.HoverImage = null;
            this.btnClose.ImageTextSpacing = 4;
            this.btnClose.Location = new System.Drawing.Point(726, 0);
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
            this.chkMax.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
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
            this.chkMax.Location = new System.Drawing.Point(662, 0);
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
            // tableLayoutPanelEx1
            // 
            this.tableLayoutPanelEx1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx1.BorderSides = System.Windows.Forms.AnchorStyles.None;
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
            this.tableLayoutPanelEx1.Location = new System.Drawing.Point(0, 181);
            this.tableLayoutPanelEx1.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelEx1.Name = "tableLayoutPanelEx1";
            this.tableLayoutPanelEx1.RowCount = 1;
            this.tableLayoutPanelEx1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx1.Size = new System.Drawing.Size(790, 130);
            this.tableLayoutPanelEx1.TabIndex = 2;
            // 
            // btnCancel
            // 
            this.btnCancel.AutoEllipsis = false;
            this.btnCancel.AutoSize = true;
            this.btnCancel.BackColor = System.Drawing.Color.White;
            this.btnCancel.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(214)))), ((int)(((byte)(221)))), ((int)(((byte)(229)))));
            this.btnCancel.BorderThickness = 1;
            this.btnCancel.CornerRadius = new CustomTypes.ArcRadiusF(6F);
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(243)))), ((int)(((byte)(247)))), ((int)(((byte)(250)))));
            this.btnCancel.DisableBackgroundImage = null;
            this.btnCancel.DisableBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(214)))), ((int)(((byte)(221)))), ((int)(((byte)(229)))));
            this.btnCancel.DisableForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(85)))), ((int)(((byte)(102)))), ((int)(((byte)(118)))));
            this.btnCancel.DisableImage = null;
            this.btnCancel.Dock = System.Windows.Forms.DockStyle.Top;
            this.btnCancel.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(85)))), ((int)(((byte)(102)))), ((int)(((byte)(118)))));
            this.btnCancel.DownBackgroundImage = null;
            this.btnCancel.DownBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(85)))), ((int)(((byte)(102)))), ((int)(((byte)(118)))));
            this.btnCancel.DownForeColor = System.Drawing.Color.White;
            this.btnCancel.DownImage = null;
            this.btnCancel.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.btnCancel.FlatAppearance.BorderSize = 0;
            this.btnCancel.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnCancel.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnCancel.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(85)))), ((int)(((byte)(102)))), ((int)(((byte)(118)))));
            this.btnCancel.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(214)))), ((int)(((byte)(221)))), ((int)(((byte)(229)))));
            this.btnCancel.HoverBackgroundImage = null;
            this.btnCancel.HoverImage = null;
            this.btnCancel.ImageTextSpacing = 4;
            this.btnCancel.Location = new System.Drawing.Point(538, 32);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(16, 32, 40, 0);
            this.btnCancel.MinimumSize = new System.Drawing.Size(208, 56);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.NormalBackColor = System.Drawing.Color.White;
            this.btnCancel.NormalBackgroundImage = null;
            this.btnCancel.NormalBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(214)))), ((int)(((byte)(221)))), ((int)(((byte)(229)))));
            this.btnCancel.NormalForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(85)))), ((int)(((byte)(102)))), ((int)(((byte)(118)))));
            this.btnCancel.NormalImage = null;
            this.btnCancel.Padding = new System.Windows.Forms.Padding(16, 8, 16, 8);
            this.btnCancel.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnCancel.Size = new System.Drawing.Size(212, 64);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.TooltipText = null;
            this.btnCancel.UseVisualStyleBackColor = false;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.AutoEllipsis = false;
            this.btnOK.AutoSize = true;
            this.btnOK.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(99)))), ((int)(((byte)(168)))), ((int)(((byte)(235)))));
            this.btnOK.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(99)))), ((int)(((byte)(168)))), ((int)(((byte)(235)))));
            this.btnOK.BorderThickness = 1;
            this.btnOK.CornerRadius = new CustomTypes.ArcRadiusF(6F);
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(99)))), ((int)(((byte)(168)))), ((int)(((byte)(235)))));
            this.btnOK.DisableBackgroundImage = null;
            this.btnOK.DisableBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(99)))), ((int)(((byte)(168)))), ((int)(((byte)(235)))));
            this.btnOK.DisableForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnOK.DisableImage = null;
            this.btnOK.Dock = System.Windows.Forms.DockStyle.Top;
            this.btnOK.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(61)))), ((int)(((byte)(142)))), ((int)(((byte)(221)))));
            this.btnOK.DownBackgroundImage = null;
            this.btnOK.DownBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(61)))), ((int)(((byte)(142)))), ((int)(((byte)(221)))));
            this.btnOK.DownImage = null;
            this.btnOK.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.btnOK.FlatAppearance.BorderSize = 0;
            this.btnOK.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOK.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnOK.ForeColor = System.Drawing.Color.White;
            this.btnOK.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(65)))), ((int)(((byte)(151)))), ((int)(((byte)(235)))));
            this.btnOK.HoverBackgroundImage = null;
            this.btnOK.HoverBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(65)))), ((int)(((byte)(151)))), ((int)(((byte)(235)))));
            this.btnOK.HoverImage = null;
            this.btnOK.ImageTextSpacing = 4;
            this.btnOK.Location = new System.Drawing.Point(294, 32);
            this.btnOK.Margin = new System.Windows.Forms.Padding(16, 32, 16, 0);
            this.btnOK.MinimumSize = new System.Drawing.Size(208, 56);
            this.btnOK.Name = "btnOK";
            this.btnOK.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(99)))), ((int)(((byte)(168)))), ((int)(((byte)(235)))));
            this.btnOK.NormalBackgroundImage = null;
            this.btnOK.NormalBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(99)))), ((int)(((byte)(168)))), ((int)(((byte)(235)))));
            this.btnOK.NormalForeColor = System.Drawing.Color.White;
            this.btnOK.NormalImage = null;
            this.btnOK.Padding = new System.Windows.Forms.Padding(16, 8, 16, 8);
            this.btnOK.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnOK.Size = new System.Drawing.Size(212, 64);
            this.btnOK.TabIndex = 0;
            this.btnOK.Text = "OK";
            this.btnOK.TooltipText = null;
            this.btnOK.UseVisualStyleBackColor = false;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // tableLayoutPanelEx2
            // 
            this.tableLayoutPanelEx2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx2.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx2.CellBorderPen = null;
            this.tableLayoutPanelEx2.ColumnCount = 2;
            this.tableLayoutPanelEx2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx2.Controls.Add(this.pnlHostCustomSize, 1, 1);
            this.tableLayoutPanelEx2.Controls.Add(this.rdbtnCustom, 0, 1);
            this.tableLayoutPanelEx2.Controls.Add(this.rdbtnAuto, 0, 0);
            this.tableLayoutPanelEx2.CursorDefault = null;
            this.tableLayoutPanelEx2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx2.ExStyleTransparent = false;
            this.tableLayoutPanelEx2.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx2.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx2.Location = new System.Drawing.Point(48, 80);
            this.tableLayoutPanelEx2.Margin = new System.Windows.Forms.Padding(48, 16, 40, 0);
            this.tableLayoutPanelEx2.Name = "tableLayoutPanelEx2";
            this.tableLayoutPanelEx2.RowCount = 2;
            this.tableLayoutPanelEx2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelEx2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelEx2.Size = new System.Drawing.Size(702, 101);
            this.tableLayoutPanelEx2.TabIndex = 1;
            // 
            // pnlHostCustomSize
            // 
            this.pnlHostCustomSize.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlHostCustomSize.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlHostCustomSize.CellBorderPen = null;
            this.pnlHostCustomSize.ColumnCount = 2;
            this.pnlHostCustomSize.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlHostCustomSize.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlHostCustomSize.Controls.Add(this.lblCustomSize, 1, 0);
            this.pnlHostCustomSize.Controls.Add(this.udCustomSize, 0, 1);
            this.pnlHostCustomSize.CursorDefault = null;
            this.pnlHostCustomSize.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlHostCustomSize.Enabled = false;
            this.pnlHostCustomSize.ExStyleTransparent = false;
            this.pnlHostCustomSize.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlHostCustomSize.ForeColor = System.Drawing.Color.Transparent;
            this.pnlHostCustomSize.Location = new System.Drawing.Point(110, 50);
            this.pnlHostCustomSize.Margin = new System.Windows.Forms.Padding(0);
            this.pnlHostCustomSize.MinimumSize = new System.Drawing.Size(0, 52);
            this.pnlHostCustomSize.Name = "pnlHostCustomSize";
            this.pnlHostCustomSize.RowCount = 3;
            this.pnlHostCustomSize.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pnlHostCustomSize.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlHostCustomSize.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pnlHostCustomSize.Size = new System.Drawing.Size(592, 52);
            this.pnlHostCustomSize.TabIndex = 2;
            // 
            // lblCustomSize
            // 
            this.lblCustomSize.AutoSize = true;
            this.lblCustomSize.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblCustomSize.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.lblCustomSize.CursorDefault = null;
            this.lblCustomSize.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblCustomSize.ExStyleTransparent = false;
            this.lblCustomSize.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblCustomSize.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblCustomSize.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblCustomSize.Location = new System.Drawing.Point(431, 2);
            this.lblCustomSize.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.lblCustomSize.Name = "lblCustomSize";
            this.pnlHostCustomSize.SetRowSpan(this.lblCustomSize, 3);
            this.lblCustomSize.Size = new System.Drawing.Size(159, 48);
            this.lblCustomSize.TabIndex = 1;
            this.lblCustomSize.Text = "MB (1~2MB)";
            this.lblCustomSize.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // udCustomSize
            // 
            this.udCustomSize.AutoSize = true;
            this.udCustomSize.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udCustomSize.BackColor = System.Drawing.Color.White;
            this.udCustomSize.BorderColor = System.Drawing.SystemColors.ActiveBorder;
            this.udCustomSize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.udCustomSize.DataBindings.Add(new System.Windows.Forms.Binding("MaxValue", this.formBindingSource, "CustomSizeMax", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            this.udCustomSize.DataBindings.Add(new System.Windows.Forms.Binding("MinValue", this.formBindingSource, "CustomSizeMin", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            this.udCustomSize.DataBindings.Add(new System.Windows.Forms.Binding("Value", this.formBindingSource, "CustomSize", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            this.udCustomSize.DecimalPlaces = 0;
            this.udCustomSize.DisableBackColor = System.Drawing.Color.White;
            this.udCustomSize.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udCustomSize.DownBackColor = System.Drawing.Color.WhiteSmoke;
            this.udCustomSize.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udCustomSize.ForeColor = System.Drawing.SystemColors.ControlText;
            this.udCustomSize.HoverBackColor = System.Drawing.Color.White;
            this.udCustomSize.ImageArrowDown = null;
            this.udCustomSize.ImageArrowUp = null;
            this.udCustomSize.Increment = 1D;
            this.udCustomSize.Location = new System.Drawing.Point(6, -2);
            this.udCustomSize.Margin = new System.Windows.Forms.Padding(6, 2, 6, 2);
            this.udCustomSize.MaxValue = 1000D;
            this.udCustomSize.MinimumSize = new System.Drawing.Size(128, 48);
            this.udCustomSize.MinValue = 0D;
            this.udCustomSize.Name = "udCustomSize";
            this.udCustomSize.NormalBackColor = System.Drawing.Color.White;
            this.udCustomSize.Padding = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.udCustomSize.Size = new System.Drawing.Size(417, 56);
            this.udCustomSize.TabIndex = 0;
            this.udCustomSize.Value = 0D;
            // 
            // rdbtnCustom
            // 
            this.rdbtnCustom.AutoEllipsis = false;
            this.rdbtnCustom.AutoSize = true;
            this.rdbtnCustom.BackColor = System.Drawing.Color.Empty;
            this.rdbtnCustom.BorderColor = System.Drawing.Color.Empty;
            this.rdbtnCustom.DataBindings.Add(new System.Windows.Forms.Binding("Checked", this.formBindingSource, "Custom", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            this.rdbtnCustom.DisableBackgroundImage = null;
            this.rdbtnCustom.DisableBackgroundImageChecked = null;
            this.rdbtnCustom.DisableImage = null;
            this.rdbtnCustom.DisableImageChecked = null;
            this.rdbtnCustom.Dock = System.Windows.Forms.DockStyle.Left;
            this.rdbtnCustom.DownBackgroundImage = null;
            this.rdbtnCustom.DownBackgroundImageChecked = null;
            this.rdbtnCustom.DownImage = null;
            this.rdbtnCustom.DownImageChecked = null;
            this.rdbtnCustom.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.rdbtnCustom.FlatAppearance.BorderSize = 0;
            this.rdbtnCustom.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.rdbtnCustom.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.rdbtnCustom.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.rdbtnCustom.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rdbtnCustom.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.rdbtnCustom.ForeColor = System.Drawing.SystemColors.ControlText;
            this.rdbtnCustom.GroupID = this.tableLayoutPanelEx2;
            this.rdbtnCustom.HoverBackgroundImage = null;
            this.rdbtnCustom.HoverBackgroundImageChecked = null;
            this.rdbtnCustom.HoverImage = null;
            this.rdbtnCustom.HoverImageChecked = null;
            this.rdbtnCustom.Location = new System.Drawing.Point(0, 50);
            this.rdbtnCustom.Margin = new System.Windows.Forms.Padding(0);
            this.rdbtnCustom.Name = "rdbtnCustom";
            this.rdbtnCustom.NormalBackgroundImage = null;
            this.rdbtnCustom.NormalBackgroundImageChecked = null;
            this.rdbtnCustom.NormalForeColor = System.Drawing.SystemColors.ControlText;
            this.rdbtnCustom.NormalImage = null;
            this.rdbtnCustom.NormalImageChecked = null;
            this.rdbtnCustom.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.rdbtnCustom.Size = new System.Drawing.Size(110, 51);
            this.rdbtnCustom.TabIndex = 1;
            this.rdbtnCustom.Text = "custom";
            this.rdbtnCustom.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.rdbtnCustom.TextChecked = null;
            this.rdbtnCustom.TooltipText = null;
            this.rdbtnCustom.TooltipTextChecked = null;
            this.rdbtnCustom.UseVisualStyleBackColor = false;
            this.rdbtnCustom.CheckedChanged += new System.EventHandler(this.rdbtnCustom_CheckedChanged);
            // 
            // rdbtnAuto
            // 
            this.rdbtnAuto.AutoEllipsis = false;
            this.rdbtnAuto.AutoSize = true;
            this.rdbtnAuto.BackColor = System.Drawing.Color.Empty;
            this.rdbtnAuto.BorderColor = System.Drawing.Color.Empty;
            this.rdbtnAuto.Checked = true;
            this.rdbtnAuto.DisableBackgroundImage = null;
            this.rdbtnAuto.DisableBackgroundImageChecked = null;
            this.rdbtnAuto.DisableImage = null;
            this.rdbtnAuto.DisableImageChecked = null;
            this.rdbtnAuto.Dock = System.Windows.Forms.DockStyle.Left;
            this.rdbtnAuto.DownBackgroundImage = null;
            this.rdbtnAuto.DownBackgroundImageChecked = null;
            this.rdbtnAuto.DownImage = null;
            this.rdbtnAuto.DownImageChecked = null;
            this.rdbtnAuto.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.rdbtnAuto.FlatAppearance.BorderSize = 0;
            this.rdbtnAuto.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.rdbtnAuto.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.rdbtnAuto.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.rdbtnAuto.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rdbtnAuto.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.rdbtnAuto.ForeColor = System.Drawing.SystemColors.ControlText;
            this.rdbtnAuto.GroupID = this.tableLayoutPanelEx2;
            this.rdbtnAuto.HoverBackgroundImage = null;
            this.rdbtnAuto.HoverBackgroundImageChecked = null;
            this.rdbtnAuto.HoverImage = null;
            this.rdbtnAuto.HoverImageChecked = null;
            this.rdbtnAuto.Location = new System.Drawing.Point(0, 0);
            this.rdbtnAuto.Margin = new System.Windows.Forms.Padding(0);
            this.rdbtnAuto.Name = "rdbtnAuto";
            this.rdbtnAuto.NormalBackgroundImage = null;
            this.rdbtnAuto.NormalBackgroundImageChecked = null;
            this.rdbtnAuto.NormalForeColor = System.Drawing.SystemColors.ControlText;
            this.rdbtnAuto.NormalImage = null;
            this.rdbtnAuto.NormalImageChecked = null;
            this.rdbtnAuto.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.rdbtnAuto.Size = new System.Drawing.Size(76, 50);
            this.rdbtnAuto.TabIndex = 0;
            this.rdbtnAuto.Text = "auto";
            this.rdbtnAuto.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.rdbtnAuto.TextChecked = null;
            this.rdbtnAuto.TooltipText = null;
            this.rdbtnAuto.TooltipTextChecked = null;
            this.rdbtnAuto.UseVisualStyleBackColor = false;
            // 
            // FormConvertSizeLimit
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(790, 311);
            this.Controls.Add(this.pnlBackground);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormConvertSizeLimit";
            this.ShowInTaskbar = false;
            this.Text = "FormConvertSizeLimit";
            this.pnlBackground.ResumeLayout(false);
            this.pnlTitleBar.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.formBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picIcon)).EndInit();
            this.tableLayoutPanelEx1.ResumeLayout(false);
            this.tableLayoutPanelEx1.PerformLayout();
            this.tableLayoutPanelEx2.ResumeLayout(false);
            this.tableLayoutPanelEx2.PerformLayout();
            this.pnlHostCustomSize.ResumeLayout(false);
            this.pnlHostCustomSize.PerformLayout();
            this.ResumeLayout(false);

        }
    }
}
