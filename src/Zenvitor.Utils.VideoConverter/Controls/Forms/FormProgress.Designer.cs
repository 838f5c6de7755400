namespace Zenvitor.Utils.VideoConverter.Controls.Forms
{
    partial class FormProgress
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.pnlBackground = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.pnlTitleBar = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.lblCaption = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.formBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.picIcon = new Zenvitor.Utils.VideoConverter.Controls.Common.PictureBoxEx();
            this.btnMin = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.btnClose = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.chkMax = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox();
            this.tableLayoutPanelEx1 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.lblInfo = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.btnCancel = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.pnlBackground.SuspendLayout();
            this.pnlTitleBar.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.formBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picIcon)).BeginInit();
            this.tableLayoutPanelEx1.SuspendLayout();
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
            this.pnlBackground.Controls.Add(this.tableLayoutPanelEx1, 0, 1);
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
            this.pnlBackground.Size = new System.Drawing.Size(1000, 320);
            this.pnlBackground.TabIndex = 1;
            // 
            // pnlTitleBar
            // 
            this.pnlTitleBar.BackColor = System.Drawing.Color.FromArgb(72, 84, 100);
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
            this.pnlTitleBar.Size = new System.Drawing.Size(1000, 64);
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
            this.lblCaption.Size = new System.Drawing.Size(744, 64);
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
            ((System.Windows.Forms.ButtonBase)this.btnMin).FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnMin.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnMin.HoverBackgroundImage = null;
            this.btnMin.HoverImage = null;
            this.btnMin.ImageTextSpacing = 4;
            this.btnMin.Location = new System.Drawing.Point(808, 0);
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
            ((System.Windows.Forms.ButtonBase)this.btnClose).FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnClose.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnClose.HoverBackgroundImage = null;
            this.btnClose.HoverImage = null;
            this.btnClose.ImageTextSpacing = 4;
            this.btnClose.Location = new System.Drawing.Point(936, 0);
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
            ((System.Windows.Forms.ButtonBase)this.chkMax).FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chkMax.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.chkMax.HoverBackgroundImage = null;
            this.chkMax.HoverBackgroundImageChecked = null;
            this.chkMax.HoverImage = null;
            this.chkMax.HoverImageChecked = null;
            this.chkMax.ImageTextSpacing = 4;
            this.chkMax.Location = new System.Drawing.Point(872, 0);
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
            this.tableLayoutPanelEx1.ColumnCount = 1;
            this.tableLayoutPanelEx1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx1.Controls.Add(this.lblInfo, 0, 0);
            this.tableLayoutPanelEx1.Controls.Add(this.progressBar, 0, 1);
            this.tableLayoutPanelEx1.Controls.Add(this.btnCancel, 0, 2);
            this.tableLayoutPanelEx1.CursorDefault = null;
            this.tableLayoutPanelEx1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx1.ExStyleTransparent = false;
            this.tableLayoutPanelEx1.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx1.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx1.Location = new System.Drawing.Point(56, 64);
            this.tableLayoutPanelEx1.Margin = new System.Windows.Forms.Padding(56, 0, 56, 0);
            this.tableLayoutPanelEx1.Name = "tableLayoutPanelEx1";
            this.tableLayoutPanelEx1.RowCount = 4;
            this.tableLayoutPanelEx1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 88F));
            this.tableLayoutPanelEx1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.tableLayoutPanelEx1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 80F));
            this.tableLayoutPanelEx1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx1.Size = new System.Drawing.Size(888, 256);
            this.tableLayoutPanelEx1.TabIndex = 1;
            // 
            // lblInfo
            // 
            this.lblInfo.AutoEllipsis = true;
            this.lblInfo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblInfo.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.lblInfo.CursorDefault = null;
            this.lblInfo.DataBindings.Add(new System.Windows.Forms.Binding("Text", this.formBindingSource, "Information", true));
            this.lblInfo.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.lblInfo.ExStyleTransparent = false;
            this.lblInfo.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblInfo.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblInfo.ForeColor = System.Drawing.Color.FromArgb(51, 51, 51);
            this.lblInfo.Location = new System.Drawing.Point(0, 51);
            this.lblInfo.Margin = new System.Windows.Forms.Padding(0);
            this.lblInfo.Name = "lblInfo";
            this.lblInfo.Size = new System.Drawing.Size(888, 37);
            this.lblInfo.TabIndex = 0;
            this.lblInfo.Text = "Info";
            this.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // progressBar
            // 
            this.progressBar.DataBindings.Add(new System.Windows.Forms.Binding("Value", this.formBindingSource, "Progress", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            this.progressBar.DataBindings.Add(new System.Windows.Forms.Binding("Style", this.formBindingSource, "Style", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            this.progressBar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.progressBar.Location = new System.Drawing.Point(3, 104);
            this.progressBar.Margin = new System.Windows.Forms.Padding(3, 16, 3, 16);
            this.progressBar.Maximum = 10000;
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new System.Drawing.Size(882, 28);
            this.progressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.progressBar.TabIndex = 1;
            // 
            // btnCancel
            // 
            this.btnCancel.BackColor = System.Drawing.Color.White;
            this.btnCancel.BorderColor = System.Drawing.Color.FromArgb(214, 221, 229);
            this.btnCancel.BorderThickness = 1;
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.DisableBackColor = System.Drawing.Color.FromArgb(128, 243, 247, 250);
            this.btnCancel.DisableBackgroundImage = null;
            this.btnCancel.DisableBorderColor = System.Drawing.Color.FromArgb(128, 214, 221, 229);
            this.btnCancel.DisableForeColor = System.Drawing.Color.FromArgb(128, 85, 102, 118);
            this.btnCancel.DisableImage = null;
            this.btnCancel.Dock = System.Windows.Forms.DockStyle.Right;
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
            ((System.Windows.Forms.ButtonBase)this.btnCancel).FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnCancel.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnCancel.ForeColor = System.Drawing.Color.FromArgb(85, 102, 118);
            this.btnCancel.HoverBackColor = System.Drawing.Color.FromArgb(214, 221, 229);
            this.btnCancel.HoverBackgroundImage = null;
            this.btnCancel.HoverImage = null;
            this.btnCancel.Location = new System.Drawing.Point(728, 162);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(0, 14, 0, 0);
            this.btnCancel.MinimumSize = new System.Drawing.Size(160, 0);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.NormalBackColor = System.Drawing.Color.White;
            this.btnCancel.NormalBackgroundImage = null;
            this.btnCancel.NormalBorderColor = System.Drawing.Color.FromArgb(214, 221, 229);
            this.btnCancel.NormalForeColor = System.Drawing.Color.FromArgb(85, 102, 118);
            this.btnCancel.NormalImage = null;
            this.btnCancel.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnCancel.Size = new System.Drawing.Size(160, 66);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.TooltipText = null;
            this.btnCancel.UseVisualStyleBackColor = false;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // FormProgress
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(1000, 320);
            this.Controls.Add(this.pnlBackground);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.Name = "FormProgress";
            this.ShowInTaskbar = false;
            this.Text = "FormProgress";
            this.pnlBackground.ResumeLayout(false);
            this.pnlTitleBar.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.formBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picIcon)).EndInit();
            this.tableLayoutPanelEx1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx pnlBackground;
        private Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx pnlTitleBar;
        private Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx lblCaption;
        private Zenvitor.Utils.VideoConverter.Controls.Common.PictureBoxEx picIcon;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton btnMin;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton btnClose;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox chkMax;
        private System.Windows.Forms.BindingSource formBindingSource;
        private Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx tableLayoutPanelEx1;
        private Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx lblInfo;
        private System.Windows.Forms.ProgressBar progressBar;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton btnCancel;
    }
}
