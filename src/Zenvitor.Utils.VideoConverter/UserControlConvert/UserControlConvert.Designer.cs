using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Component;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert
{
    public partial class UserControlConvert : UserControl
    {
        /// <summary>
        /// Builds the layout; child panels stay suspended until all cells are filled, then resume
        /// in one pass.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(UserControlConvert));
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack1 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack2 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack3 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient colorLinearGradient1 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient colorLinearGradient2 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient();
            DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
            this.toolTip = new ToolTip(this.components);
            this.menuConvertList = new ContextMenuStrip(this.components);
            this.toolStripSeparator1 = new ToolStripSeparator();
            this.toolStripSeparator2 = new ToolStripSeparator();
            this.tablePanel = new TableLayoutPanelEx();
            this.pnlTop = new FlowLayoutPanelEx();
            this.btnAddFile = new ImageButton();
            this.btnEdit = new ImageButton();
            this.pnlControlPanelProfile = new TableLayoutPanelEx();
            this.pnlOutputPath = new TableLayoutPanelEx();
            this.textOutput = new TextBoxEx();
            this.btnChooseDir = new ImageButton();
            this.lblOutput = new LabelEx();
            this.lblProfile = new LabelEx();
            this.drpbtnProfile = new ImageDropDownButton();
            this.conversionParametersBindingSource = new SyncBindingSource(this.components);
            this.tableLayoutPanelEx6 = new TableLayoutPanelEx();
            this.btnOpenOutput = new ImageButton();
            this.btnSettings = new ImageButton();
            this.chkConvert = new ImageCheckBox();
            this.pnlControlPanelRight = new TableLayoutPanelEx();
            this.btnOpenSnapshot = new ImageButton();
            this.btnSnapshot = new ImageButton();
            this.btnShowFullscreen = new ImageButton();
            this.pnlPlayer = new TableLayoutPanelEx();
            this.picPlayer = new PictureBoxExFFMpeg();
            this.pnlPlayerControler = new TableLayoutPanelEx();
            this.drpbtnPlayerVolume = new ImageVolumeButton();
            this.chkPlayerStart = new ImageCheckBox();
            this.btnPlayerStop = new ImageButton();
            this.lblPlayerProgress = new LabelEx();
            this.trackPlayerProgress = new Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar();
            this.pnlControlPanelLeft = new TableLayoutPanelEx();
            this.btnRemove = new ImageButton();
            this.btnClear = new ImageButton();
            this.chkMerge = new ImageCheckBox();
            this.tablePanelListArea = new TableLayoutPanelEx();
            this.tablePanelListAreaCover = new TableLayoutPanelEx();
            this.btnAddFileMiddle = new ImageButton();
            this.tableLayoutPanelEx1 = new TableLayoutPanelEx();
            this.lblAddFileMiddle = new LabelEx();
            this.pnlHostConversions = new PanelEx();
            this.dgvConversions = new DataGridViewEx();
            this.conversionTaskBindingSource = new SyncBindingSource(this.components);
            this.tableLayoutPanelEx8 = new TableLayoutPanelEx();
            this.labelEx2 = new LabelEx();
            this.labelEx1 = new LabelEx();
            this.imageCheckBox1 = new ImageCheckBox();
            this.tsmiConvertPlay = new ToolStripMenuItemEx();
            this.tsmiConvertEdit = new ToolStripMenuItemEx();
            this.tsmiConvertAdd = new ToolStripMenuItemEx();
            this.tsmiConvertRemove = new ToolStripMenuItemEx();
            this.tsmiConvertClear = new ToolStripMenuItemEx();
            this.tsmiConvertOpen = new ToolStripMenuItemEx();
            this.tsmiConvertInfo = new ToolStripMenuItemEx();
            this.dataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            DataGridViewTextBoxColumn fileInfoDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.menuConvertList.SuspendLayout();
            this.tablePanel.SuspendLayout();
            this.pnlTop.SuspendLayout();
            this.pnlControlPanelProfile.SuspendLayout();
            this.pnlOutputPath.SuspendLayout();
            ((ISupportInitialize)this.conversionParametersBindingSource).BeginInit();
            this.tableLayoutPanelEx6.SuspendLayout();
            this.pnlControlPanelRight.SuspendLayout();
            this.pnlPlayer.SuspendLayout();
            ((ISupportInitialize)this.picPlayer).BeginInit();
            this.pnlPlayerControler.SuspendLayout();
            this.pnlControlPanelLeft.SuspendLayout();
            this.tablePanelListArea.SuspendLayout();
            this.tablePanelListAreaCover.SuspendLayout();
            this.tableLayoutPanelEx1.SuspendLayout();
            this.pnlHostConversions.SuspendLayout();
            ((ISupportInitialize)this.dgvConversions).BeginInit();
            ((ISupportInitialize)this.conversionTaskBindingSource).BeginInit();
            this.tableLayoutPanelEx8.SuspendLayout();
            this.SuspendLayout();
            // 
            // menuConvertList
            // 
            this.menuConvertList.ImageScalingSize = new Size(52, 52);
            this.menuConvertList.Items.AddRange(new ToolStripItem[] {
            this.tsmiConvertPlay,
            this.tsmiConvertEdit,
            this.toolStripSeparator1,
            this.tsmiConvertAdd,
            this.tsmiConvertRemove,
            this.tsmiConvertClear,
            this.toolStripSeparator2,
            this.tsmiConvertOpen,
            this.tsmiConvertInfo});
            this.menuConvertList.Name = "menuConvertList";
            this.menuConvertList.Size = new Size(201, 282);
            this.menuConvertList.Opening += new CancelEventHandler(this.menuConvertList_Opening);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new Size(197, 6);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new Size(197, 6);
            // 
            // tablePanel
            // 
            this.tablePanel.BackgroundImageLayout = ImageLayout.Center;
            this.tablePanel.BorderSides = AnchorStyles.None;
            this.tablePanel.CellBorderPen = null;
            this.tablePanel.ColumnCount = 2;
            this.tablePanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tablePanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 490F));
            this.tablePanel.Controls.Add(this.pnlTop, 0, 0);
            this.tablePanel.Controls.Add(this.pnlControlPanelProfile, 0, 3);
            this.tablePanel.Controls.Add(this.tableLayoutPanelEx6, 1, 3);
            this.tablePanel.Controls.Add(this.pnlControlPanelRight, 1, 2);
            this.tablePanel.Controls.Add(this.pnlPlayer, 1, 1);
            this.tablePanel.Controls.Add(this.pnlControlPanelLeft, 0, 2);
            this.tablePanel.Controls.Add(this.tablePanelListArea, 0, 1);
            this.tablePanel.Controls.Add(this.tableLayoutPanelEx8, 0, 4);
            this.tablePanel.CursorDefault = null;
            this.tablePanel.Dock = DockStyle.Fill;
            this.tablePanel.ExStyleTransparent = false;
            this.tablePanel.Font = new Font("Microsoft YaHei UI", 9F);
            this.tablePanel.ForeColor = Color.Transparent;
            this.tablePanel.Location = new Point(0, 0);
            this.tablePanel.Margin = new Padding(0);
            this.tablePanel.Name = "tablePanel";
            this.tablePanel.RowCount = 5;
            this.tablePanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 62F));
            this.tablePanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tablePanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 45F));
            this.tablePanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 135F));
            this.tablePanel.RowStyles.Add(new RowStyle());
            this.tablePanel.Size = new Size(1375, 1000);
            this.tablePanel.TabIndex = 1;
            // 
            // pnlTop
            // 
            this.pnlTop.BackgroundImageLayout = ImageLayout.Center;
            this.pnlTop.BorderColor = Color.FromArgb(214, 221, 229);
            this.pnlTop.BorderSides = AnchorStyles.Bottom;
            this.tablePanel.SetColumnSpan(this.pnlTop, 2);
            this.pnlTop.Controls.Add(this.btnAddFile);
            this.pnlTop.Controls.Add(this.btnEdit);
            this.pnlTop.CursorDefault = null;
            this.pnlTop.Dock = DockStyle.Fill;
            this.pnlTop.ExStyleTransparent = false;
            this.pnlTop.Font = new Font("Microsoft YaHei UI", 9F);
            this.pnlTop.ForeColor = Color.Transparent;
            this.pnlTop.Location = new Point(0, 0);
            this.pnlTop.Margin = new Padding(0);
            this.pnlTop.Name = "pnlTop";
            this.pnlTop.Size = new Size(1375, 62);
            this.pnlTop.TabIndex = 0;
            this.pnlTop.WrapContents = false;
            // 
            // btnAddFile
            // 
            this.btnAddFile.AutoEllipsis = false;
            this.btnAddFile.AutoSize = true;
            this.btnAddFile.BackColor = Color.FromArgb(99, 168, 235);
            this.btnAddFile.BorderColor = Color.FromArgb(99, 168, 235);
            this.btnAddFile.BorderThickness = 1;
            this.btnAddFile.CornerRadius = new ArcRadiusF(6F);
            this.btnAddFile.DisableBackColor = Color.FromArgb(128, 243, 247, 250);
            this.btnAddFile.DisableBackgroundImage = null;
            this.btnAddFile.DisableBorderColor = Color.FromArgb(128, 214, 221, 229);
            this.btnAddFile.DisableForeColor = Color.FromArgb(128, 85, 102, 118);
            this.btnAddFile.DisableImage = null;
            this.btnAddFile.Dock = DockStyle.Left;
            this.btnAddFile.DownBackColor = Color.FromArgb(214, 231, 247);
            this.btnAddFile.DownBackgroundImage = null;
            this.btnAddFile.DownImage = null;
            this.btnAddFile.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnAddFile.FlatAppearance.BorderSize = 0;
            this.btnAddFile.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnAddFile.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnAddFile.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnAddFile).FlatStyle = FlatStyle.Flat;
            this.btnAddFile.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnAddFile.ForeColor = Color.White;
            this.btnAddFile.HoverBackColor = Color.White;
            this.btnAddFile.HoverBackgroundImage = null;
            this.btnAddFile.HoverBorderColor = Color.FromArgb(214, 221, 229);
            this.btnAddFile.HoverForeColor = Color.FromArgb(99, 168, 235);
            this.btnAddFile.HoverImage = null;
            this.btnAddFile.ImageTextSpacing = 4;
            this.btnAddFile.Location = new Point(16, 10);
            this.btnAddFile.Margin = new Padding(16, 10, 10, 10);
            this.btnAddFile.MinimumSize = new Size(162, 42);
            this.btnAddFile.Name = "btnAddFile";
            this.btnAddFile.NormalBackColor = Color.FromArgb(99, 168, 235);
            this.btnAddFile.NormalBackgroundImage = null;
            this.btnAddFile.NormalBorderColor = Color.FromArgb(99, 168, 235);
            this.btnAddFile.NormalForeColor = Color.White;
            this.btnAddFile.NormalImage = null;
            this.btnAddFile.Padding = new Padding(20, 0, 20, 0);
            this.btnAddFile.PaddingExtra = new Padding(2);
            this.btnAddFile.Size = new Size(166, 46);
            this.btnAddFile.TabIndex = 0;
            this.btnAddFile.Text = "Add file";
            this.btnAddFile.TextAlign = ContentAlignment.MiddleRight;
            this.btnAddFile.TooltipText = null;
            this.btnAddFile.UseVisualStyleBackColor = false;
            this.btnAddFile.Click += new System.EventHandler(this.btnAddFile_Click);
            // 
            // btnEdit
            // 
            this.btnEdit.AutoEllipsis = false;
            this.btnEdit.AutoSize = true;
            this.btnEdit.BackColor = Color.FromArgb(243, 247, 250);
            this.btnEdit.BorderColor = Color.FromArgb(214, 221, 229);
            this.btnEdit.BorderThickness = 1;
            this.btnEdit.CornerRadius = new ArcRadiusF(6F);
            this.btnEdit.DisableBackColor = Color.FromArgb(128, 243, 247, 250);
            this.btnEdit.DisableBackgroundImage = null;
            this.btnEdit.DisableBorderColor = Color.FromArgb(128, 214, 221, 229);
            this.btnEdit.DisableForeColor = Color.FromArgb(128, 85, 102, 118);
            this.btnEdit.DisableImage = null;
            this.btnEdit.Dock = DockStyle.Left;
            this.btnEdit.DownBackColor = Color.FromArgb(61, 142, 221);
            this.btnEdit.DownBackgroundImage = null;
            this.btnEdit.DownImage = null;
            this.btnEdit.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnEdit.FlatAppearance.BorderSize = 0;
            this.btnEdit.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnEdit.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnEdit.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnEdit).FlatStyle = FlatStyle.Flat;
            this.btnEdit.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnEdit.ForeColor = Color.FromArgb(85, 102, 118);
            this.btnEdit.HoverBackColor = Color.FromArgb(65, 151, 235);
            this.btnEdit.HoverBackgroundImage = null;
            this.btnEdit.HoverBorderColor = Color.Transparent;
            this.btnEdit.HoverForeColor = Color.White;
            this.btnEdit.HoverImage = null;
            this.btnEdit.ImageTextSpacing = 4;
            this.btnEdit.Location = new Point(208, 10);
            this.btnEdit.Margin = new Padding(16, 10, 10, 10);
            this.btnEdit.MinimumSize = new Size(162, 42);
            this.btnEdit.Name = "btnEdit";
            this.btnEdit.NormalBackColor = Color.FromArgb(243, 247, 250);
            this.btnEdit.NormalBackgroundImage = null;
            this.btnEdit.NormalBorderColor = Color.FromArgb(214, 221, 229);
            this.btnEdit.NormalForeColor = Color.FromArgb(85, 102, 118);
            this.btnEdit.NormalImage = null;
            this.btnEdit.Padding = new Padding(20, 0, 20, 0);
            this.btnEdit.PaddingExtra = new Padding(2);
            this.btnEdit.Size = new Size(166, 46);
            this.btnEdit.TabIndex = 1;
            this.btnEdit.Text = "Edit";
            this.btnEdit.TextAlign = ContentAlignment.MiddleRight;
            this.btnEdit.TooltipText = null;
            this.btnEdit.UseVisualStyleBackColor = false;
            this.btnEdit.Click += new System.EventHandler(this.btnEdit_Click);
            // 
            // pnlControlPanelProfile
            // 
            this.pnlControlPanelProfile.BackgroundImageLayout = ImageLayout.Center;
            this.pnlControlPanelProfile.BorderSides = AnchorStyles.None;
            this.pnlControlPanelProfile.CellBorderPen = null;
            this.pnlControlPanelProfile.ColumnCount = 2;
            this.pnlControlPanelProfile.ColumnStyles.Add(new ColumnStyle());
            this.pnlControlPanelProfile.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.pnlControlPanelProfile.Controls.Add(this.pnlOutputPath, 1, 1);
            this.pnlControlPanelProfile.Controls.Add(this.lblOutput, 0, 1);
            this.pnlControlPanelProfile.Controls.Add(this.lblProfile, 0, 0);
            this.pnlControlPanelProfile.Controls.Add(this.drpbtnProfile, 1, 0);
            this.pnlControlPanelProfile.CursorDefault = null;
            this.pnlControlPanelProfile.Dock = DockStyle.Fill;
            this.pnlControlPanelProfile.ExStyleTransparent = false;
            this.pnlControlPanelProfile.Font = new Font("Microsoft YaHei UI", 9F);
            this.pnlControlPanelProfile.ForeColor = Color.Transparent;
            this.pnlControlPanelProfile.Location = new Point(0, 831);
            this.pnlControlPanelProfile.Margin = new Padding(0, 0, 15, 0);
            this.pnlControlPanelProfile.Name = "pnlControlPanelProfile";
            this.pnlControlPanelProfile.RowCount = 2;
            this.pnlControlPanelProfile.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.pnlControlPanelProfile.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.pnlControlPanelProfile.Size = new Size(870, 135);
            this.pnlControlPanelProfile.TabIndex = 5;
            // 
            // pnlOutputPath
            // 
            this.pnlOutputPath.BackColor = Color.FromArgb(243, 247, 250);
            this.pnlOutputPath.BackgroundImageLayout = ImageLayout.Center;
            this.pnlOutputPath.BorderSides = AnchorStyles.None;
            this.pnlOutputPath.CellBorderPen = null;
            this.pnlOutputPath.ColumnCount = 2;
            this.pnlOutputPath.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.pnlOutputPath.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40F));
            this.pnlOutputPath.Controls.Add(this.textOutput, 0, 1);
            this.pnlOutputPath.Controls.Add(this.btnChooseDir, 1, 0);
            this.pnlOutputPath.CornerRadius = new ArcRadiusF(6F);
            this.pnlOutputPath.CursorDefault = null;
            this.pnlOutputPath.Dock = DockStyle.Top;
            this.pnlOutputPath.ExStyleTransparent = false;
            this.pnlOutputPath.Font = new Font("Microsoft YaHei UI", 9F);
            this.pnlOutputPath.ForeColor = Color.Transparent;
            this.pnlOutputPath.Location = new Point(97, 76);
            this.pnlOutputPath.Margin = new Padding(1, 9, 1, 1);
            this.pnlOutputPath.MinimumSize = new Size(0, 32);
            this.pnlOutputPath.Name = "pnlOutputPath";
            this.pnlOutputPath.RowCount = 3;
            this.pnlOutputPath.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.pnlOutputPath.RowStyles.Add(new RowStyle());
            this.pnlOutputPath.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.pnlOutputPath.Size = new Size(772, 32);
            this.pnlOutputPath.TabIndex = 3;
            this.pnlOutputPath.Click += new System.EventHandler(this.pnlOutputPath_Click);
            // 
            // textOutput
            // 
            this.textOutput.BackColor = Color.FromArgb(243, 247, 250);
            this.textOutput.BackgroundImageLayout = ImageLayout.Center;
            this.textOutput.BorderStyle = BorderStyle.None;
            this.textOutput.CursorDefault = null;
            this.textOutput.Dock = DockStyle.Fill;
            this.textOutput.ExStyleTransparent = false;
            this.textOutput.Font = new Font("Microsoft YaHei UI", 9F);
            this.textOutput.ForeColor = Color.FromArgb(102, 102, 102);
            this.textOutput.Location = new Point(12, 6);
            this.textOutput.Margin = new Padding(12, 1, 1, 1);
            this.textOutput.Name = "textOutput";
            this.textOutput.Size = new Size(719, 20);
            this.textOutput.TabIndex = 0;
            this.textOutput.Leave += new System.EventHandler(this.textOutput_Leave);
            // 
            // btnChooseDir
            // 
            this.btnChooseDir.BackColor = Color.Empty;
            this.btnChooseDir.BorderColor = Color.Empty;
            this.btnChooseDir.DisableBackgroundImage = null;
            this.btnChooseDir.DisableImage = null;
            this.btnChooseDir.Dock = DockStyle.Fill;
            this.btnChooseDir.DownBackgroundImage = null;
            this.btnChooseDir.DownImage = null;
            this.btnChooseDir.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnChooseDir.FlatAppearance.BorderSize = 0;
            this.btnChooseDir.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnChooseDir.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnChooseDir.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnChooseDir).FlatStyle = FlatStyle.Flat;
            this.btnChooseDir.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnChooseDir.HoverBackgroundImage = null;
            this.btnChooseDir.HoverImage = null;
            this.btnChooseDir.ImageTextSpacing = 4;
            this.btnChooseDir.Location = new Point(733, 1);
            this.btnChooseDir.Margin = new Padding(1);
            this.btnChooseDir.Name = "btnChooseDir";
            this.btnChooseDir.NormalBackgroundImage = null;
            this.btnChooseDir.NormalImage = null;
            this.btnChooseDir.PaddingExtra = new Padding(2);
            this.pnlOutputPath.SetRowSpan(this.btnChooseDir, 3);
            this.btnChooseDir.Size = new Size(38, 30);
            this.btnChooseDir.TabIndex = 1;
            this.btnChooseDir.TooltipText = null;
            this.btnChooseDir.UseVisualStyleBackColor = false;
            this.btnChooseDir.Click += new System.EventHandler(this.btnChooseDir_Click);
            // 
            // lblOutput
            // 
            this.lblOutput.AutoSize = true;
            this.lblOutput.BackgroundImageLayout = ImageLayout.Center;
            this.lblOutput.BorderSides = AnchorStyles.None;
            this.lblOutput.CursorDefault = null;
            this.lblOutput.Dock = DockStyle.Top;
            this.lblOutput.ExStyleTransparent = false;
            this.lblOutput.FlatStyle = FlatStyle.Flat;
            this.lblOutput.Font = new Font("Microsoft YaHei UI", 9F);
            this.lblOutput.ForeColor = Color.FromArgb(102, 102, 102);
            this.lblOutput.Location = new Point(18, 76);
            this.lblOutput.Margin = new Padding(18, 9, 1, 1);
            this.lblOutput.MinimumSize = new Size(0, 32);
            this.lblOutput.Name = "lblOutput";
            this.lblOutput.Padding = new Padding(0, 0, 15, 0);
            this.lblOutput.Size = new Size(77, 32);
            this.lblOutput.TabIndex = 2;
            this.lblOutput.Text = "Output:";
            this.lblOutput.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // lblProfile
            // 
            this.lblProfile.AutoSize = true;
            this.lblProfile.BackgroundImageLayout = ImageLayout.Center;
            this.lblProfile.BorderSides = AnchorStyles.None;
            this.lblProfile.CursorDefault = null;
            this.lblProfile.Dock = DockStyle.Bottom;
            this.lblProfile.ExStyleTransparent = false;
            this.lblProfile.FlatStyle = FlatStyle.Flat;
            this.lblProfile.Font = new Font("Microsoft YaHei UI", 9F);
            this.lblProfile.ForeColor = Color.FromArgb(102, 102, 102);
            this.lblProfile.Location = new Point(18, 26);
            this.lblProfile.Margin = new Padding(18, 1, 1, 9);
            this.lblProfile.MinimumSize = new Size(0, 32);
            this.lblProfile.Name = "lblProfile";
            this.lblProfile.Padding = new Padding(0, 0, 15, 0);
            this.lblProfile.Size = new Size(77, 32);
            this.lblProfile.TabIndex = 0;
            this.lblProfile.Text = "Profile:";
            this.lblProfile.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // drpbtnProfile
            // 
            this.drpbtnProfile.BackColor = Color.FromArgb(243, 247, 250);
            this.drpbtnProfile.BorderColor = Color.Empty;
            this.drpbtnProfile.CornerRadius = new ArcRadiusF(6F);
            this.drpbtnProfile.DataBindings.Add(new Binding("Text", this.conversionParametersBindingSource, "CurrentProfileString", true, DataSourceUpdateMode.Never));
            this.drpbtnProfile.DisableBackgroundImage = null;
            this.drpbtnProfile.DisableBackgroundImageChecked = null;
            this.drpbtnProfile.DisableDropDownButtonImage = null;
            this.drpbtnProfile.DisableDropDownButtonImageChecked = null;
            this.drpbtnProfile.DisableImage = null;
            this.drpbtnProfile.DisableImageChecked = null;
            this.drpbtnProfile.Dock = DockStyle.Bottom;
            this.drpbtnProfile.DownBackgroundImage = null;
            this.drpbtnProfile.DownBackgroundImageChecked = null;
            this.drpbtnProfile.DownDropDownButtonImage = null;
            this.drpbtnProfile.DownImage = null;
            this.drpbtnProfile.DownImageChecked = null;
            this.drpbtnProfile.DropDownButtonWidth = 36F;
            this.drpbtnProfile.DropDownForm = null;
            this.drpbtnProfile.DropDownMenu = null;
            this.drpbtnProfile.DropDownPosition = new Point(0, 0);
            this.drpbtnProfile.DropDownSource = null;
            this.drpbtnProfile.DropDownTriangleHeight = 6F;
            this.drpbtnProfile.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.drpbtnProfile.FlatAppearance.BorderSize = 0;
            this.drpbtnProfile.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.drpbtnProfile.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.drpbtnProfile.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.drpbtnProfile).FlatStyle = FlatStyle.Flat;
            this.drpbtnProfile.Font = new Font("Microsoft YaHei UI", 9F);
            this.drpbtnProfile.ForeColor = Color.FromArgb(85, 102, 118);
            this.drpbtnProfile.HoverBackgroundImage = null;
            this.drpbtnProfile.HoverBackgroundImageChecked = null;
            this.drpbtnProfile.HoverDropDownButtonImage = null;
            this.drpbtnProfile.HoverImage = null;
            this.drpbtnProfile.HoverImageChecked = null;
            this.drpbtnProfile.Location = new Point(97, 26);
            this.drpbtnProfile.Margin = new Padding(1, 1, 1, 9);
            this.drpbtnProfile.Name = "drpbtnProfile";
            this.drpbtnProfile.NormalBackColor = Color.FromArgb(243, 247, 250);
            this.drpbtnProfile.NormalBackgroundImage = null;
            this.drpbtnProfile.NormalBackgroundImageChecked = null;
            this.drpbtnProfile.NormalDropDownButtonImage = null;
            this.drpbtnProfile.NormalDropDownButtonImageChecked = null;
            this.drpbtnProfile.NormalForeColor = Color.FromArgb(85, 102, 118);
            this.drpbtnProfile.NormalImage = null;
            this.drpbtnProfile.NormalImageChecked = null;
            this.drpbtnProfile.Padding = new Padding(8, 0, 0, 0);
            this.drpbtnProfile.PaddingExtra = new Padding(0);
            this.drpbtnProfile.SeparatorLineColor = SystemColors.ControlDarkDark;
            this.drpbtnProfile.Size = new Size(772, 32);
            this.drpbtnProfile.TabIndex = 1;
            this.drpbtnProfile.Text = "MP4 - Same as source (...)";
            this.drpbtnProfile.TextAlign = ContentAlignment.MiddleLeft;
            this.drpbtnProfile.TextChecked = null;
            this.drpbtnProfile.TooltipText = null;
            this.drpbtnProfile.TooltipTextChecked = null;
            this.drpbtnProfile.UseVisualStyleBackColor = false;
            this.drpbtnProfile.TextChanged += new System.EventHandler(this.drpbtnProfile_TextChanged);
            // 
            // conversionParametersBindingSource
            // 
            this.conversionParametersBindingSource.DataSource = typeof(Zenvitor.Utils.VideoConverter.Model.ConversionParameters);
            // 
            // tableLayoutPanelEx6
            // 
            this.tableLayoutPanelEx6.BackgroundImageLayout = ImageLayout.Center;
            this.tableLayoutPanelEx6.BorderSides = AnchorStyles.None;
            this.tableLayoutPanelEx6.CellBorderPen = null;
            this.tableLayoutPanelEx6.ColumnCount = 2;
            this.tableLayoutPanelEx6.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelEx6.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanelEx6.Controls.Add(this.btnOpenOutput, 0, 1);
            this.tableLayoutPanelEx6.Controls.Add(this.btnSettings, 0, 0);
            this.tableLayoutPanelEx6.Controls.Add(this.chkConvert, 1, 0);
            this.tableLayoutPanelEx6.CursorDefault = null;
            this.tableLayoutPanelEx6.Dock = DockStyle.Fill;
            this.tableLayoutPanelEx6.ExStyleTransparent = false;
            this.tableLayoutPanelEx6.Font = new Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx6.ForeColor = Color.Transparent;
            this.tableLayoutPanelEx6.Location = new Point(885, 831);
            this.tableLayoutPanelEx6.Margin = new Padding(0);
            this.tableLayoutPanelEx6.Name = "tableLayoutPanelEx6";
            this.tableLayoutPanelEx6.RowCount = 2;
            this.tableLayoutPanelEx6.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.tableLayoutPanelEx6.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.tableLayoutPanelEx6.Size = new Size(490, 135);
            this.tableLayoutPanelEx6.TabIndex = 6;
            // 
            // btnOpenOutput
            // 
            this.btnOpenOutput.AutoEllipsis = false;
            this.btnOpenOutput.AutoSize = true;
            this.btnOpenOutput.BackColor = Color.FromArgb(243, 247, 250);
            this.btnOpenOutput.BorderColor = Color.FromArgb(214, 221, 229);
            this.btnOpenOutput.BorderThickness = 1;
            this.btnOpenOutput.CornerRadius = new ArcRadiusF(6F);
            this.btnOpenOutput.DisableBackColor = Color.FromArgb(128, 243, 247, 250);
            this.btnOpenOutput.DisableBackgroundImage = null;
            this.btnOpenOutput.DisableBorderColor = Color.FromArgb(128, 214, 221, 229);
            this.btnOpenOutput.DisableForeColor = Color.FromArgb(128, 85, 102, 118);
            this.btnOpenOutput.DisableImage = null;
            this.btnOpenOutput.Dock = DockStyle.Fill;
            this.btnOpenOutput.DownBackColor = Color.FromArgb(61, 142, 221);
            this.btnOpenOutput.DownBackgroundImage = null;
            this.btnOpenOutput.DownImage = null;
            this.btnOpenOutput.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnOpenOutput.FlatAppearance.BorderSize = 0;
            this.btnOpenOutput.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnOpenOutput.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnOpenOutput.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnOpenOutput).FlatStyle = FlatStyle.Flat;
            this.btnOpenOutput.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnOpenOutput.ForeColor = Color.FromArgb(85, 102, 118);
            this.btnOpenOutput.HoverBackColor = Color.FromArgb(65, 151, 235);
            this.btnOpenOutput.HoverBackgroundImage = null;
            this.btnOpenOutput.HoverBorderColor = Color.Transparent;
            this.btnOpenOutput.HoverForeColor = Color.White;
            this.btnOpenOutput.HoverImage = null;
            this.btnOpenOutput.ImageTextSpacing = 4;
            this.btnOpenOutput.Location = new Point(0, 75);
            this.btnOpenOutput.Margin = new Padding(0, 8, 5, 25);
            this.btnOpenOutput.MinimumSize = new Size(130, 35);
            this.btnOpenOutput.Name = "btnOpenOutput";
            this.btnOpenOutput.NormalBackColor = Color.FromArgb(243, 247, 250);
            this.btnOpenOutput.NormalBackgroundImage = null;
            this.btnOpenOutput.NormalBorderColor = Color.FromArgb(214, 221, 229);
            this.btnOpenOutput.NormalForeColor = Color.FromArgb(85, 102, 118);
            this.btnOpenOutput.NormalImage = null;
            this.btnOpenOutput.Padding = new Padding(10, 0, 10, 0);
            this.btnOpenOutput.PaddingExtra = new Padding(0, 2, 1, 2);
            this.btnOpenOutput.Size = new Size(157, 35);
            this.btnOpenOutput.TabIndex = 1;
            this.btnOpenOutput.Text = "Open output dir";
            this.btnOpenOutput.TooltipText = null;
            this.btnOpenOutput.UseVisualStyleBackColor = false;
            this.btnOpenOutput.Click += new System.EventHandler(this.btnOpenOutput_Click);
            // 
            // btnSettings
            // 
            this.btnSettings.AutoEllipsis = false;
            this.btnSettings.AutoSize = true;
            this.btnSettings.BackColor = Color.FromArgb(243, 247, 250);
            this.btnSettings.BorderColor = Color.FromArgb(214, 221, 229);
            this.btnSettings.BorderThickness = 1;
            this.btnSettings.CornerRadius = new ArcRadiusF(6F);
            this.btnSettings.DisableBackColor = Color.FromArgb(128, 243, 247, 250);
            this.btnSettings.DisableBackgroundImage = null;
            this.btnSettings.DisableBorderColor = Color.FromArgb(128, 214, 221, 229);
            this.btnSettings.DisableForeColor = Color.FromArgb(128, 85, 102, 118);
            this.btnSettings.DisableImage = null;
            this.btnSettings.Dock = DockStyle.Fill;
            this.btnSettings.DownBackColor = Color.FromArgb(61, 142, 221);
            this.btnSettings.DownBackgroundImage = null;
            this.btnSettings.DownImage = null;
            this.btnSettings.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnSettings.FlatAppearance.BorderSize = 0;
            this.btnSettings.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnSettings.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnSettings.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnSettings).FlatStyle = FlatStyle.Flat;
            this.btnSettings.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnSettings.ForeColor = Color.FromArgb(85, 102, 118);
            this.btnSettings.HoverBackColor = Color.FromArgb(65, 151, 235);
            this.btnSettings.HoverBackgroundImage = null;
            this.btnSettings.HoverBorderColor = Color.Transparent;
            this.btnSettings.HoverForeColor = Color.White;
            this.btnSettings.HoverImage = null;
            this.btnSettings.ImageTextSpacing = 4;
            this.btnSettings.Location = new Point(0, 25);
            this.btnSettings.Margin = new Padding(0, 25, 5, 8);
            this.btnSettings.MinimumSize = new Size(130, 35);
            this.btnSettings.Name = "btnSettings";
            this.btnSettings.NormalBackColor = Color.FromArgb(243, 247, 250);
            this.btnSettings.NormalBackgroundImage = null;
            this.btnSettings.NormalBorderColor = Color.FromArgb(214, 221, 229);
            this.btnSettings.NormalForeColor = Color.FromArgb(85, 102, 118);
            this.btnSettings.NormalImage = null;
            this.btnSettings.Padding = new Padding(10, 0, 10, 0);
            this.btnSettings.PaddingExtra = new Padding(0, 2, 1, 2);
            this.btnSettings.Size = new Size(157, 35);
            this.btnSettings.TabIndex = 0;
            this.btnSettings.Text = "Settings";
            this.btnSettings.TooltipText = null;
            this.btnSettings.UseVisualStyleBackColor = false;
            this.btnSettings.Click += new System.EventHandler(this.btnSettings_Click);
            // 
            // chkConvert
            // 
            this.chkConvert.BackColor = Color.FromArgb(99, 168, 235);
            this.chkConvert.BorderColor = Color.Empty;
            this.chkConvert.CornerRadius = new ArcRadiusF(6F);
            this.chkConvert.DisableBackColor = Color.FromArgb(128, 99, 168, 235);
            this.chkConvert.DisableBackgroundImage = null;
            this.chkConvert.DisableBackgroundImageChecked = null;
            this.chkConvert.DisableForeColor = Color.FromArgb(128, 255, 255, 255);
            this.chkConvert.DisableImage = null;
            this.chkConvert.DisableImageChecked = null;
            this.chkConvert.Dock = DockStyle.Fill;
            this.chkConvert.DownBackColor = Color.FromArgb(61, 142, 221);
            this.chkConvert.DownBackgroundImage = null;
            this.chkConvert.DownBackgroundImageChecked = null;
            this.chkConvert.DownImage = null;
            this.chkConvert.DownImageChecked = null;
            this.chkConvert.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.chkConvert.FlatAppearance.BorderSize = 0;
            this.chkConvert.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.chkConvert.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.chkConvert.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.chkConvert).FlatStyle = FlatStyle.Flat;
            this.chkConvert.Font = new Font("Microsoft YaHei UI", 21.75F);
            this.chkConvert.ForeColor = Color.White;
            this.chkConvert.HoverBackColor = Color.FromArgb(65, 151, 235);
            this.chkConvert.HoverBackgroundImage = null;
            this.chkConvert.HoverBackgroundImageChecked = null;
            this.chkConvert.HoverImage = null;
            this.chkConvert.HoverImageChecked = null;
            this.chkConvert.ImageTextSpacing = 4;
            this.chkConvert.Location = new Point(180, 25);
            this.chkConvert.Margin = new Padding(18, 25, 18, 25);
            this.chkConvert.Name = "chkConvert";
            this.chkConvert.NormalBackColor = Color.FromArgb(99, 168, 235);
            this.chkConvert.NormalBackgroundImage = null;
            this.chkConvert.NormalBackgroundImageChecked = null;
            this.chkConvert.NormalForeColor = Color.White;
            this.chkConvert.NormalImage = null;
            this.chkConvert.NormalImageChecked = null;
            this.chkConvert.Padding = new Padding(20, 0, 20, 0);
            this.chkConvert.PaddingExtra = new Padding(2);
            this.tableLayoutPanelEx6.SetRowSpan(this.chkConvert, 2);
            this.chkConvert.Size = new Size(292, 85);
            this.chkConvert.TabIndex = 2;
            this.chkConvert.Text = "Convert";
            this.chkConvert.TextAlign = ContentAlignment.MiddleRight;
            this.chkConvert.TextChecked = null;
            this.chkConvert.TooltipText = null;
            this.chkConvert.TooltipTextChecked = null;
            this.chkConvert.UseVisualStyleBackColor = false;
            this.chkConvert.CheckedChanging += new HandledEventHandler(this.chkConvert_CheckedChanging);
            this.chkConvert.CheckedChanged += new System.EventHandler(this.chkConvert_CheckedChanged);
            this.chkConvert.SizeChanged += new System.EventHandler(this.chkConvert_SizeChanged);
            this.chkConvert.TextChanged += new System.EventHandler(this.chkConvert_TextChanged);
            // 
            // pnlControlPanelRight
            // 
            this.pnlControlPanelRight.BackgroundImageLayout = ImageLayout.Center;
            this.pnlControlPanelRight.BorderColor = Color.FromArgb(214, 221, 229);
            this.pnlControlPanelRight.BorderSides = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left;
            this.pnlControlPanelRight.CellBorderPen = null;
            this.pnlControlPanelRight.ColumnCount = 3;
            this.pnlControlPanelRight.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.pnlControlPanelRight.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.pnlControlPanelRight.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.pnlControlPanelRight.Controls.Add(this.btnOpenSnapshot, 2, 0);
            this.pnlControlPanelRight.Controls.Add(this.btnSnapshot, 1, 0);
            this.pnlControlPanelRight.Controls.Add(this.btnShowFullscreen, 0, 0);
            this.pnlControlPanelRight.CursorDefault = null;
            this.pnlControlPanelRight.Dock = DockStyle.Fill;
            this.pnlControlPanelRight.ExStyleTransparent = false;
            this.pnlControlPanelRight.Font = new Font("Microsoft YaHei UI", 9F);
            this.pnlControlPanelRight.ForeColor = Color.Transparent;
            this.pnlControlPanelRight.Location = new Point(885, 786);
            this.pnlControlPanelRight.Margin = new Padding(0);
            this.pnlControlPanelRight.Name = "pnlControlPanelRight";
            this.pnlControlPanelRight.RowCount = 1;
            this.pnlControlPanelRight.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.pnlControlPanelRight.Size = new Size(490, 45);
            this.pnlControlPanelRight.TabIndex = 4;
            // 
            // btnOpenSnapshot
            // 
            this.btnOpenSnapshot.BackColor = Color.Empty;
            this.btnOpenSnapshot.BorderColor = Color.Empty;
            this.btnOpenSnapshot.DisableBackgroundImage = null;
            this.btnOpenSnapshot.DisableImage = null;
            this.btnOpenSnapshot.Dock = DockStyle.Fill;
            this.btnOpenSnapshot.DownBackgroundImage = null;
            this.btnOpenSnapshot.DownImage = null;
            this.btnOpenSnapshot.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnOpenSnapshot.FlatAppearance.BorderSize = 0;
            this.btnOpenSnapshot.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnOpenSnapshot.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnOpenSnapshot.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnOpenSnapshot).FlatStyle = FlatStyle.Flat;
            this.btnOpenSnapshot.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnOpenSnapshot.HoverBackgroundImage = null;
            this.btnOpenSnapshot.HoverImage = null;
            this.btnOpenSnapshot.ImageTextSpacing = 4;
            this.btnOpenSnapshot.Location = new Point(336, 0);
            this.btnOpenSnapshot.Margin = new Padding(10, 0, 10, 0);
            this.btnOpenSnapshot.Name = "btnOpenSnapshot";
            this.btnOpenSnapshot.NormalBackgroundImage = null;
            this.btnOpenSnapshot.NormalImage = null;
            this.btnOpenSnapshot.PaddingExtra = new Padding(2);
            this.btnOpenSnapshot.Size = new Size(144, 45);
            this.btnOpenSnapshot.TabIndex = 2;
            this.btnOpenSnapshot.TooltipText = null;
            this.btnOpenSnapshot.UseVisualStyleBackColor = false;
            this.btnOpenSnapshot.Click += new System.EventHandler(this.btnOpenSnapshot_Click);
            // 
            // btnSnapshot
            // 
            this.btnSnapshot.BackColor = Color.Empty;
            this.btnSnapshot.BorderColor = Color.Empty;
            this.btnSnapshot.DisableBackgroundImage = null;
            this.btnSnapshot.DisableImage = null;
            this.btnSnapshot.Dock = DockStyle.Fill;
            this.btnSnapshot.DownBackgroundImage = null;
            this.btnSnapshot.DownImage = null;
            this.btnSnapshot.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnSnapshot.FlatAppearance.BorderSize = 0;
            this.btnSnapshot.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnSnapshot.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnSnapshot.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnSnapshot).FlatStyle = FlatStyle.Flat;
            this.btnSnapshot.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnSnapshot.HoverBackgroundImage = null;
            this.btnSnapshot.HoverImage = null;
            this.btnSnapshot.ImageTextSpacing = 4;
            this.btnSnapshot.Location = new Point(173, 0);
            this.btnSnapshot.Margin = new Padding(10, 0, 10, 0);
            this.btnSnapshot.Name = "btnSnapshot";
            this.btnSnapshot.NormalBackgroundImage = null;
            this.btnSnapshot.NormalImage = null;
            this.btnSnapshot.PaddingExtra = new Padding(2);
            this.btnSnapshot.Size = new Size(143, 45);
            this.btnSnapshot.TabIndex = 1;
            this.btnSnapshot.TooltipText = null;
            this.btnSnapshot.UseVisualStyleBackColor = false;
            this.btnSnapshot.Click += new System.EventHandler(this.btnSnapshot_Click);
            // 
            // btnShowFullscreen
            // 
            this.btnShowFullscreen.BackColor = Color.Empty;
            this.btnShowFullscreen.BorderColor = Color.Empty;
            this.btnShowFullscreen.DisableBackgroundImage = null;
            this.btnShowFullscreen.DisableImage = null;
            this.btnShowFullscreen.Dock = DockStyle.Fill;
            this.btnShowFullscreen.DownBackgroundImage = null;
            this.btnShowFullscreen.DownImage = null;
            this.btnShowFullscreen.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnShowFullscreen.FlatAppearance.BorderSize = 0;
            this.btnShowFullscreen.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnShowFullscreen.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnShowFullscreen.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnShowFullscreen).FlatStyle = FlatStyle.Flat;
            this.btnShowFullscreen.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnShowFullscreen.HoverBackgroundImage = null;
            this.btnShowFullscreen.HoverImage = null;
            this.btnShowFullscreen.ImageTextSpacing = 4;
            this.btnShowFullscreen.Location = new Point(10, 0);
            this.btnShowFullscreen.Margin = new Padding(10, 0, 10, 0);
            this.btnShowFullscreen.Name = "btnShowFullscreen";
            this.btnShowFullscreen.NormalBackgroundImage = null;
            this.btnShowFullscreen.NormalImage = null;
            this.btnShowFullscreen.PaddingExtra = new Padding(2);
            this.btnShowFullscreen.Size = new Size(143, 45);
            this.btnShowFullscreen.TabIndex = 0;
            this.btnShowFullscreen.TooltipText = null;
            this.btnShowFullscreen.UseVisualStyleBackColor = false;
            this.btnShowFullscreen.Click += new System.EventHandler(this.btnShowFullscreen_Click);
            // 
            // pnlPlayer
            // 
            this.pnlPlayer.BackgroundImageLayout = ImageLayout.Center;
            this.pnlPlayer.BorderColor = Color.FromArgb(214, 221, 229);
            this.pnlPlayer.BorderSides = AnchorStyles.Left;
            this.pnlPlayer.CellBorderPen = null;
            this.pnlPlayer.ColumnCount = 1;
            this.pnlPlayer.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.pnlPlayer.Controls.Add(this.picPlayer, 0, 0);
            this.pnlPlayer.Controls.Add(this.pnlPlayerControler, 0, 1);
            this.pnlPlayer.CursorDefault = null;
            this.pnlPlayer.Dock = DockStyle.Fill;
            this.pnlPlayer.ExStyleTransparent = false;
            this.pnlPlayer.Font = new Font("Microsoft YaHei UI", 9F);
            this.pnlPlayer.ForeColor = Color.Transparent;
            this.pnlPlayer.Location = new Point(885, 62);
            this.pnlPlayer.Margin = new Padding(0);
            this.pnlPlayer.Name = "pnlPlayer";
            this.pnlPlayer.RowCount = 2;
            this.pnlPlayer.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.pnlPlayer.RowStyles.Add(new RowStyle(SizeType.Absolute, 58F));
            this.pnlPlayer.Size = new Size(490, 724);
            this.pnlPlayer.TabIndex = 2;
            // 
            // picPlayer
            // 
            this.picPlayer.BackColor = Color.Black;
            this.picPlayer.BackgroundImageLayout = ImageLayout.Center;
            this.picPlayer.Dock = DockStyle.Fill;
            this.picPlayer.Font = new Font("Microsoft YaHei UI", 9F);
            this.picPlayer.Image = null;
            this.picPlayer.Location = new Point(0, 0);
            this.picPlayer.Margin = new Padding(0);
            this.picPlayer.Name = "picPlayer";
            this.picPlayer.PaddingExtra = new Padding(0);
            this.picPlayer.Size = new Size(490, 666);
            this.picPlayer.SizeMode = PictureBoxSizeMode.Zoom;
            this.picPlayer.TabIndex = 0;
            this.picPlayer.TabStop = false;
            // 
            // pnlPlayerControler
            // 
            this.pnlPlayerControler.BackColor = Color.FromArgb(43, 50, 69);
            this.pnlPlayerControler.BackgroundImageLayout = ImageLayout.Center;
            this.pnlPlayerControler.BorderSides = AnchorStyles.None;
            this.pnlPlayerControler.CellBorderPen = null;
            this.pnlPlayerControler.ColumnCount = 4;
            this.pnlPlayerControler.ColumnStyles.Add(new ColumnStyle());
            this.pnlPlayerControler.ColumnStyles.Add(new ColumnStyle());
            this.pnlPlayerControler.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.pnlPlayerControler.ColumnStyles.Add(new ColumnStyle());
            this.pnlPlayerControler.Controls.Add(this.drpbtnPlayerVolume, 3, 0);
            this.pnlPlayerControler.Controls.Add(this.chkPlayerStart, 0, 0);
            this.pnlPlayerControler.Controls.Add(this.btnPlayerStop, 1, 0);
            this.pnlPlayerControler.Controls.Add(this.lblPlayerProgress, 2, 0);
            this.pnlPlayerControler.Controls.Add(this.trackPlayerProgress, 2, 1);
            this.pnlPlayerControler.CursorDefault = null;
            this.pnlPlayerControler.Dock = DockStyle.Fill;
            this.pnlPlayerControler.ExStyleTransparent = false;
            this.pnlPlayerControler.Font = new Font("Microsoft YaHei UI", 9F);
            this.pnlPlayerControler.ForeColor = Color.Transparent;
            this.pnlPlayerControler.Location = new Point(0, 666);
            this.pnlPlayerControler.Margin = new Padding(0);
            this.pnlPlayerControler.Name = "pnlPlayerControler";
            this.pnlPlayerControler.RowCount = 2;
            this.pnlPlayerControler.RowStyles.Add(new RowStyle());
            this.pnlPlayerControler.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.pnlPlayerControler.Size = new Size(490, 58);
            this.pnlPlayerControler.TabIndex = 0;
            // 
            // drpbtnPlayerVolume
            // 
            this.drpbtnPlayerVolume.BackColor = Color.Empty;
            this.drpbtnPlayerVolume.BorderColor = Color.Empty;
            this.drpbtnPlayerVolume.DisableBackgroundImage = null;
            this.drpbtnPlayerVolume.DisableBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.DisableBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.DisableDropDownButtonImage = null;
            this.drpbtnPlayerVolume.DisableDropDownButtonImageChecked = null;
            this.drpbtnPlayerVolume.DisableImage = null;
            this.drpbtnPlayerVolume.DisableImageChecked = null;
            this.drpbtnPlayerVolume.DisableImageMuted = null;
            this.drpbtnPlayerVolume.Dock = DockStyle.Fill;
            this.drpbtnPlayerVolume.DownBackgroundImage = null;
            this.drpbtnPlayerVolume.DownBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.DownBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.DownDropDownButtonImage = null;
            this.drpbtnPlayerVolume.DownImage = null;
            this.drpbtnPlayerVolume.DownImageChecked = null;
            this.drpbtnPlayerVolume.DownImageMuted = null;
            this.drpbtnPlayerVolume.DropDownButtonWidth = 0F;
            this.drpbtnPlayerVolume.DropDownMenu = null;
            this.drpbtnPlayerVolume.DropDownPosition = new Point(0, 0);
            this.drpbtnPlayerVolume.DropDownSource = null;
            this.drpbtnPlayerVolume.DropDownTriangleHeight = 0F;
            this.drpbtnPlayerVolume.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.drpbtnPlayerVolume.FlatAppearance.BorderSize = 0;
            this.drpbtnPlayerVolume.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.drpbtnPlayerVolume.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.drpbtnPlayerVolume.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.drpbtnPlayerVolume).FlatStyle = FlatStyle.Flat;
            this.drpbtnPlayerVolume.Font = new Font("Microsoft YaHei UI", 9F);
            this.drpbtnPlayerVolume.HoverBackgroundImage = null;
            this.drpbtnPlayerVolume.HoverBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.HoverBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.HoverDropDownButtonImage = null;
            this.drpbtnPlayerVolume.HoverImage = null;
            this.drpbtnPlayerVolume.HoverImageChecked = null;
            this.drpbtnPlayerVolume.HoverImageMuted = null;
            this.drpbtnPlayerVolume.ImageAlign = ContentAlignment.MiddleCenter;
            this.drpbtnPlayerVolume.ImageTextSpacing = 4;
            this.drpbtnPlayerVolume.Location = new Point(440, 5);
            this.drpbtnPlayerVolume.Margin = new Padding(10, 5, 10, 5);
            this.drpbtnPlayerVolume.Name = "drpbtnPlayerVolume";
            this.drpbtnPlayerVolume.NormalBackgroundImage = null;
            this.drpbtnPlayerVolume.NormalBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.NormalBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.NormalDropDownButtonImage = null;
            this.drpbtnPlayerVolume.NormalDropDownButtonImageChecked = null;
            this.drpbtnPlayerVolume.NormalImage = null;
            this.drpbtnPlayerVolume.NormalImageChecked = null;
            this.drpbtnPlayerVolume.NormalImageMuted = null;
            this.drpbtnPlayerVolume.PaddingExtra = new Padding(2);
            this.pnlPlayerControler.SetRowSpan(this.drpbtnPlayerVolume, 2);
            this.drpbtnPlayerVolume.SeparatorLineColor = SystemColors.ControlDarkDark;
            this.drpbtnPlayerVolume.Size = new Size(40, 48);
            this.drpbtnPlayerVolume.TabIndex = 4;
            this.drpbtnPlayerVolume.TextChecked = null;
            this.drpbtnPlayerVolume.TooltipText = null;
            this.drpbtnPlayerVolume.TooltipTextChecked = null;
            this.drpbtnPlayerVolume.UseVisualStyleBackColor = false;
            this.drpbtnPlayerVolume.Volume = 0;
            // 
            // chkPlayerStart
            // 
            this.chkPlayerStart.BackColor = Color.Empty;
            this.chkPlayerStart.BorderColor = Color.Empty;
            this.chkPlayerStart.DisableBackgroundImage = null;
            this.chkPlayerStart.DisableBackgroundImageChecked = null;
            this.chkPlayerStart.DisableImage = null;
            this.chkPlayerStart.DisableImageChecked = null;
            this.chkPlayerStart.Dock = DockStyle.Fill;
            this.chkPlayerStart.DownBackgroundImage = null;
            this.chkPlayerStart.DownBackgroundImageChecked = null;
            this.chkPlayerStart.DownImage = null;
            this.chkPlayerStart.DownImageChecked = null;
            this.chkPlayerStart.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.chkPlayerStart.FlatAppearance.BorderSize = 0;
            this.chkPlayerStart.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.chkPlayerStart.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.chkPlayerStart.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.chkPlayerStart).FlatStyle = FlatStyle.Flat;
            this.chkPlayerStart.Font = new Font("Microsoft YaHei UI", 9F);
            this.chkPlayerStart.HoverBackgroundImage = null;
            this.chkPlayerStart.HoverBackgroundImageChecked = null;
            this.chkPlayerStart.HoverImage = null;
            this.chkPlayerStart.HoverImageChecked = null;
            this.chkPlayerStart.ImageTextSpacing = 4;
            this.chkPlayerStart.Location = new Point(10, 5);
            this.chkPlayerStart.Margin = new Padding(10, 5, 2, 5);
            this.chkPlayerStart.Name = "chkPlayerStart";
            this.chkPlayerStart.NormalBackgroundImage = null;
            this.chkPlayerStart.NormalBackgroundImageChecked = null;
            this.chkPlayerStart.NormalImage = null;
            this.chkPlayerStart.NormalImageChecked = null;
            this.chkPlayerStart.PaddingExtra = new Padding(2);
            this.pnlPlayerControler.SetRowSpan(this.chkPlayerStart, 2);
            this.chkPlayerStart.Size = new Size(40, 48);
            this.chkPlayerStart.TabIndex = 0;
            this.chkPlayerStart.TextChecked = null;
            this.chkPlayerStart.TooltipText = null;
            this.chkPlayerStart.TooltipTextChecked = null;
            this.chkPlayerStart.UseVisualStyleBackColor = false;
            this.chkPlayerStart.CheckedChanging += new HandledEventHandler(this.chkPlayerStart_CheckedChanging);
            // 
            // btnPlayerStop
            // 
            this.btnPlayerStop.BackColor = Color.Empty;
            this.btnPlayerStop.BorderColor = Color.Empty;
            this.btnPlayerStop.DisableBackgroundImage = null;
            this.btnPlayerStop.DisableImage = null;
            this.btnPlayerStop.Dock = DockStyle.Fill;
            this.btnPlayerStop.DownBackgroundImage = null;
            this.btnPlayerStop.DownImage = null;
            this.btnPlayerStop.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnPlayerStop.FlatAppearance.BorderSize = 0;
            this.btnPlayerStop.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnPlayerStop.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnPlayerStop.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnPlayerStop).FlatStyle = FlatStyle.Flat;
            this.btnPlayerStop.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnPlayerStop.HoverBackgroundImage = null;
            this.btnPlayerStop.HoverImage = null;
            this.btnPlayerStop.ImageTextSpacing = 4;
            this.btnPlayerStop.Location = new Point(54, 5);
            this.btnPlayerStop.Margin = new Padding(2, 5, 10, 5);
            this.btnPlayerStop.Name = "btnPlayerStop";
            this.btnPlayerStop.NormalBackgroundImage = null;
            this.btnPlayerStop.NormalImage = null;
            this.btnPlayerStop.PaddingExtra = new Padding(2);
            this.pnlPlayerControler.SetRowSpan(this.btnPlayerStop, 2);
            this.btnPlayerStop.Size = new Size(40, 48);
            this.btnPlayerStop.TabIndex = 1;
            this.btnPlayerStop.TooltipText = null;
            this.btnPlayerStop.UseVisualStyleBackColor = false;
            // 
            // lblPlayerProgress
            // 
            this.lblPlayerProgress.AutoSize = true;
            this.lblPlayerProgress.BackgroundImageLayout = ImageLayout.Center;
            this.lblPlayerProgress.BorderSides = AnchorStyles.None;
            this.lblPlayerProgress.CursorDefault = null;
            this.lblPlayerProgress.Dock = DockStyle.Right;
            this.lblPlayerProgress.ExStyleTransparent = false;
            this.lblPlayerProgress.FlatStyle = FlatStyle.Flat;
            this.lblPlayerProgress.Font = new Font("Microsoft YaHei UI", 8.25F);
            this.lblPlayerProgress.ForeColor = Color.FromArgb(99, 168, 235);
            this.lblPlayerProgress.Location = new Point(289, 0);
            this.lblPlayerProgress.Margin = new Padding(0, 0, 8, 0);
            this.lblPlayerProgress.Name = "lblPlayerProgress";
            this.lblPlayerProgress.Size = new Size(133, 23);
            this.lblPlayerProgress.TabIndex = 2;
            this.lblPlayerProgress.Text = "00:00:00 / 00:00:00";
            this.lblPlayerProgress.TextAlign = ContentAlignment.BottomCenter;
            // 
            // trackPlayerProgress
            // 
            this.trackPlayerProgress.BackColor = Color.Transparent;
            this.trackPlayerProgress.ClipRangeHigh = 0L;
            this.trackPlayerProgress.ClipRangeImageHigh = (Image)resources.GetObject("trackPlayerProgress.ClipRangeImageHigh");
            this.trackPlayerProgress.ClipRangeImageLow = (Image)resources.GetObject("trackPlayerProgress.ClipRangeImageLow");
            this.trackPlayerProgress.ClipRangeLow = 0L;
            colorPack1.Border = Color.Transparent;
            colorPack1.Face = Color.FromArgb(128, 51, 153, 255);
            colorPack1.Highlight = Color.White;
            this.trackPlayerProgress.ColorDown = colorPack1;
            colorPack2.Border = Color.Transparent;
            colorPack2.Face = Color.FromArgb(192, 51, 153, 255);
            colorPack2.Highlight = Color.White;
            this.trackPlayerProgress.ColorHover = colorPack2;
            colorPack3.Border = Color.Transparent;
            colorPack3.Face = Color.FromArgb(224, 51, 153, 255);
            colorPack3.Highlight = Color.White;
            this.trackPlayerProgress.ColorUp = colorPack3;
            this.trackPlayerProgress.Dock = DockStyle.Fill;
            this.trackPlayerProgress.EnableClipRanges = false;
            this.trackPlayerProgress.FloatValue = false;
            this.trackPlayerProgress.FloatValueFont = new Font("Microsoft YaHei UI", 8F, FontStyle.Bold);
            this.trackPlayerProgress.Font = new Font("Microsoft YaHei UI", 9F);
            this.trackPlayerProgress.IsKeepSections = true;
            this.trackPlayerProgress.JumpToMouse = true;
            this.trackPlayerProgress.Label = null;
            this.trackPlayerProgress.LabelFont = new Font("Microsoft YaHei UI", 12F, FontStyle.Bold);
            this.trackPlayerProgress.Location = new Point(105, 24);
            this.trackPlayerProgress.Margin = new Padding(1, 1, 1, 10);
            this.trackPlayerProgress.Name = "trackPlayerProgress";
            this.trackPlayerProgress.ShowFocus = false;
            this.trackPlayerProgress.Size = new Size(324, 24);
            colorLinearGradient1.ColorA = Color.FromArgb(81, 81, 85);
            colorLinearGradient1.ColorB = Color.FromArgb(81, 81, 85);
            this.trackPlayerProgress.SliderColorHigh = colorLinearGradient1;
            colorLinearGradient2.ColorA = Color.FromArgb(99, 168, 235);
            colorLinearGradient2.ColorB = Color.FromArgb(99, 168, 235);
            this.trackPlayerProgress.SliderColorLow = colorLinearGradient2;
            this.trackPlayerProgress.SliderHighlightPt = (PointF)resources.GetObject("trackPlayerProgress.SliderHighlightPt");
            this.trackPlayerProgress.SliderIndentAdjust = -4;
            this.trackPlayerProgress.SliderSize = new Size(20, 20);
            this.trackPlayerProgress.SliderWidthHigh = 1F;
            this.trackPlayerProgress.SliderWidthLow = 1F;
            this.trackPlayerProgress.TabIndex = 3;
            this.trackPlayerProgress.ThumbImage = null;
            this.trackPlayerProgress.TickThickness = 1F;
            this.trackPlayerProgress.TrackImageHigh = null;
            this.trackPlayerProgress.TrackImageLow = null;
            this.trackPlayerProgress.TrackScaleRectangle = new Rectangle(0, 0, 0, 0);
            this.trackPlayerProgress.UpDownShow = false;
            this.trackPlayerProgress.Value = 100;
            this.trackPlayerProgress.ValueAdjusted = 100F;
            this.trackPlayerProgress.ValueBoxFont = new Font("Microsoft YaHei UI", 8.25F);
            this.trackPlayerProgress.ValueDivisor = Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.gTrackBar.eValueDivisor.e1;
            this.trackPlayerProgress.ValueStrFormat = null;
            // 
            // pnlControlPanelLeft
            // 
            this.pnlControlPanelLeft.BackgroundImageLayout = ImageLayout.Center;
            this.pnlControlPanelLeft.BorderColor = Color.FromArgb(214, 221, 229);
            this.pnlControlPanelLeft.BorderSides = AnchorStyles.Top | AnchorStyles.Bottom;
            this.pnlControlPanelLeft.CellBorderPen = null;
            this.pnlControlPanelLeft.ColumnCount = 3;
            this.pnlControlPanelLeft.ColumnStyles.Add(new ColumnStyle());
            this.pnlControlPanelLeft.ColumnStyles.Add(new ColumnStyle());
            this.pnlControlPanelLeft.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.pnlControlPanelLeft.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 12F));
            this.pnlControlPanelLeft.Controls.Add(this.btnRemove, 1, 0);
            this.pnlControlPanelLeft.Controls.Add(this.btnClear, 0, 0);
            this.pnlControlPanelLeft.Controls.Add(this.chkMerge, 2, 0);
            this.pnlControlPanelLeft.CursorDefault = null;
            this.pnlControlPanelLeft.Dock = DockStyle.Fill;
            this.pnlControlPanelLeft.ExStyleTransparent = false;
            this.pnlControlPanelLeft.Font = new Font("Microsoft YaHei UI", 9F);
            this.pnlControlPanelLeft.ForeColor = Color.Transparent;
            this.pnlControlPanelLeft.Location = new Point(0, 786);
            this.pnlControlPanelLeft.Margin = new Padding(0);
            this.pnlControlPanelLeft.Name = "pnlControlPanelLeft";
            this.pnlControlPanelLeft.RowCount = 1;
            this.pnlControlPanelLeft.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.pnlControlPanelLeft.Size = new Size(885, 45);
            this.pnlControlPanelLeft.TabIndex = 3;
            // 
            // btnRemove
            // 
            this.btnRemove.AutoEllipsis = false;
            this.btnRemove.AutoSize = true;
            this.btnRemove.BackColor = Color.Empty;
            this.btnRemove.BorderColor = Color.Empty;
            this.btnRemove.DisableBackgroundImage = null;
            this.btnRemove.DisableForeColor = Color.FromArgb(128, 85, 102, 118);
            this.btnRemove.DisableImage = null;
            this.btnRemove.Dock = DockStyle.Left;
            this.btnRemove.DownBackgroundImage = null;
            this.btnRemove.DownImage = null;
            this.btnRemove.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnRemove.FlatAppearance.BorderSize = 0;
            this.btnRemove.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnRemove.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnRemove.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnRemove).FlatStyle = FlatStyle.Flat;
            this.btnRemove.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnRemove.ForeColor = Color.FromArgb(85, 102, 118);
            this.btnRemove.HoverBackgroundImage = null;
            this.btnRemove.HoverImage = null;
            this.btnRemove.ImageTextSpacing = 4;
            this.btnRemove.Location = new Point(285, 0);
            this.btnRemove.Margin = new Padding(0);
            this.btnRemove.Name = "btnRemove";
            this.btnRemove.NormalBackgroundImage = null;
            this.btnRemove.NormalForeColor = Color.FromArgb(85, 102, 118);
            this.btnRemove.NormalImage = null;
            this.btnRemove.PaddingExtra = new Padding(2);
            this.btnRemove.Size = new Size(147, 45);
            this.btnRemove.TabIndex = 1;
            this.btnRemove.Text = "Remove Selected";
            this.btnRemove.TextAlign = ContentAlignment.MiddleLeft;
            this.btnRemove.TooltipText = null;
            this.btnRemove.UseVisualStyleBackColor = false;
            this.btnRemove.Click += new System.EventHandler(this.btnRemove_Click);
            // 
            // btnClear
            // 
            this.btnClear.AutoEllipsis = false;
            this.btnClear.AutoSize = true;
            this.btnClear.BackColor = Color.Empty;
            this.btnClear.BorderColor = Color.Empty;
            this.btnClear.DisableBackgroundImage = null;
            this.btnClear.DisableForeColor = Color.FromArgb(128, 85, 102, 118);
            this.btnClear.DisableImage = null;
            this.btnClear.Dock = DockStyle.Left;
            this.btnClear.DownBackgroundImage = null;
            this.btnClear.DownImage = null;
            this.btnClear.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnClear.FlatAppearance.BorderSize = 0;
            this.btnClear.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnClear.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnClear.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnClear).FlatStyle = FlatStyle.Flat;
            this.btnClear.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnClear.ForeColor = Color.FromArgb(85, 102, 118);
            this.btnClear.HoverBackgroundImage = null;
            this.btnClear.HoverImage = null;
            this.btnClear.ImageTextSpacing = 4;
            this.btnClear.Location = new Point(18, 0);
            this.btnClear.Margin = new Padding(18, 0, 150, 0);
            this.btnClear.Name = "btnClear";
            this.btnClear.NormalBackgroundImage = null;
            this.btnClear.NormalForeColor = Color.FromArgb(85, 102, 118);
            this.btnClear.NormalImage = null;
            this.btnClear.PaddingExtra = new Padding(2);
            this.btnClear.Size = new Size(117, 45);
            this.btnClear.TabIndex = 0;
            this.btnClear.Text = "Clear task list";
            this.btnClear.TextAlign = ContentAlignment.MiddleLeft;
            this.btnClear.TooltipText = null;
            this.btnClear.UseVisualStyleBackColor = false;
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // chkMerge
            // 
            this.chkMerge.AutoEllipsis = false;
            this.chkMerge.AutoSize = true;
            this.chkMerge.BackColor = Color.Empty;
            this.chkMerge.BorderColor = Color.Empty;
            this.chkMerge.DataBindings.Add(new Binding("Checked", this.conversionParametersBindingSource, "CurrentIsMerge", true, DataSourceUpdateMode.OnPropertyChanged));
            this.chkMerge.DisableBackgroundImage = null;
            this.chkMerge.DisableBackgroundImageChecked = null;
            this.chkMerge.DisableForeColor = Color.FromArgb(128, 85, 102, 118);
            this.chkMerge.DisableImage = null;
            this.chkMerge.DisableImageChecked = null;
            this.chkMerge.Dock = DockStyle.Right;
            this.chkMerge.DownBackgroundImage = null;
            this.chkMerge.DownBackgroundImageChecked = null;
            this.chkMerge.DownImage = null;
            this.chkMerge.DownImageChecked = null;
            this.chkMerge.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.chkMerge.FlatAppearance.BorderSize = 0;
            this.chkMerge.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.chkMerge.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.chkMerge.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.chkMerge).FlatStyle = FlatStyle.Flat;
            this.chkMerge.Font = new Font("Microsoft YaHei UI", 9F);
            this.chkMerge.ForeColor = Color.FromArgb(85, 102, 118);
            this.chkMerge.HoverBackgroundImage = null;
            this.chkMerge.HoverBackgroundImageChecked = null;
            this.chkMerge.HoverImage = null;
            this.chkMerge.HoverImageChecked = null;
            this.chkMerge.ImageTextSpacing = 4;
            this.chkMerge.Location = new Point(714, 0);
            this.chkMerge.Margin = new Padding(0, 0, 10, 0);
            this.chkMerge.Name = "chkMerge";
            this.chkMerge.NormalBackgroundImage = null;
            this.chkMerge.NormalBackgroundImageChecked = null;
            this.chkMerge.NormalForeColor = Color.FromArgb(85, 102, 118);
            this.chkMerge.NormalImage = null;
            this.chkMerge.NormalImageChecked = null;
            this.chkMerge.PaddingExtra = new Padding(2);
            this.chkMerge.Size = new Size(161, 45);
            this.chkMerge.TabIndex = 2;
            this.chkMerge.Text = "Merge into one file";
            this.chkMerge.TextAlign = ContentAlignment.MiddleLeft;
            this.chkMerge.TextChecked = null;
            this.chkMerge.TooltipText = null;
            this.chkMerge.TooltipTextChecked = null;
            this.chkMerge.UseVisualStyleBackColor = false;
            this.chkMerge.CheckedChanged += new System.EventHandler(this.chkMerge_CheckedChanged);
            // 
            // tablePanelListArea
            // 
            this.tablePanelListArea.AllowDrop = true;
            this.tablePanelListArea.BackgroundImageLayout = ImageLayout.Center;
            this.tablePanelListArea.BorderSides = AnchorStyles.None;
            this.tablePanelListArea.CellBorderPen = null;
            this.tablePanelListArea.ColumnCount = 1;
            this.tablePanelListArea.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tablePanelListArea.Controls.Add(this.tablePanelListAreaCover, 0, 0);
            this.tablePanelListArea.Controls.Add(this.pnlHostConversions, 0, 1);
            this.tablePanelListArea.CursorDefault = null;
            this.tablePanelListArea.Dock = DockStyle.Fill;
            this.tablePanelListArea.ExStyleTransparent = false;
            this.tablePanelListArea.Font = new Font("Microsoft YaHei UI", 9F);
            this.tablePanelListArea.ForeColor = Color.Transparent;
            this.tablePanelListArea.Location = new Point(0, 62);
            this.tablePanelListArea.Margin = new Padding(0);
            this.tablePanelListArea.Name = "tablePanelListArea";
            this.tablePanelListArea.RowCount = 2;
            this.tablePanelListArea.RowStyles.Add(new RowStyle());
            this.tablePanelListArea.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tablePanelListArea.Size = new Size(885, 724);
            this.tablePanelListArea.TabIndex = 1;
            this.tablePanelListArea.DragDrop += new DragEventHandler(this.tablePanelListArea_DragDrop);
            this.tablePanelListArea.DragEnter += new DragEventHandler(this.tablePanelListArea_DragEnter);
            this.tablePanelListArea.DragOver += new DragEventHandler(this.tablePanelListArea_DragOver);
            this.tablePanelListArea.DragLeave += new System.EventHandler(this.tablePanelListArea_DragLeave);
            this.tablePanelListArea.Resize += new System.EventHandler(this.tablePanelListArea_Resize);
            // 
            // tablePanelListAreaCover
            // 
            this.tablePanelListAreaCover.BackColor = Color.FromArgb(99, 168, 235);
            this.tablePanelListAreaCover.BackgroundImageLayout = ImageLayout.Stretch;
            this.tablePanelListAreaCover.BorderSides = AnchorStyles.None;
            this.tablePanelListAreaCover.CellBorderPen = null;
            this.tablePanelListAreaCover.ColumnCount = 3;
            this.tablePanelListAreaCover.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tablePanelListAreaCover.ColumnStyles.Add(new ColumnStyle());
            this.tablePanelListAreaCover.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tablePanelListAreaCover.Controls.Add(this.btnAddFileMiddle, 1, 2);
            this.tablePanelListAreaCover.Controls.Add(this.tableLayoutPanelEx1, 0, 1);
            this.tablePanelListAreaCover.CursorDefault = null;
            this.tablePanelListAreaCover.Dock = DockStyle.Fill;
            this.tablePanelListAreaCover.ExStyleTransparent = false;
            this.tablePanelListAreaCover.Font = new Font("Microsoft YaHei UI", 9F);
            this.tablePanelListAreaCover.ForeColor = Color.Transparent;
            this.tablePanelListAreaCover.Location = new Point(0, 0);
            this.tablePanelListAreaCover.Margin = new Padding(0);
            this.tablePanelListAreaCover.Name = "tablePanelListAreaCover";
            this.tablePanelListAreaCover.RowCount = 4;
            this.tablePanelListAreaCover.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.tablePanelListAreaCover.RowStyles.Add(new RowStyle());
            this.tablePanelListAreaCover.RowStyles.Add(new RowStyle());
            this.tablePanelListAreaCover.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.tablePanelListAreaCover.Size = new Size(885, 562);
            this.tablePanelListAreaCover.TabIndex = 0;
            // 
            // btnAddFileMiddle
            // 
            this.btnAddFileMiddle.AutoEllipsis = false;
            this.btnAddFileMiddle.AutoSize = true;
            this.btnAddFileMiddle.BorderColor = Color.White;
            this.btnAddFileMiddle.BorderThickness = 2;
            this.btnAddFileMiddle.CornerRadius = new ArcRadiusF(21.5F);
            this.btnAddFileMiddle.DisableBackgroundImage = null;
            this.btnAddFileMiddle.DisableImage = null;
            this.btnAddFileMiddle.Dock = DockStyle.Left;
            this.btnAddFileMiddle.DownBackColor = Color.FromArgb(214, 231, 247);
            this.btnAddFileMiddle.DownBackgroundImage = null;
            this.btnAddFileMiddle.DownImage = null;
            this.btnAddFileMiddle.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnAddFileMiddle.FlatAppearance.BorderSize = 0;
            this.btnAddFileMiddle.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnAddFileMiddle.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnAddFileMiddle.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnAddFileMiddle).FlatStyle = FlatStyle.Flat;
            this.btnAddFileMiddle.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnAddFileMiddle.ForeColor = Color.White;
            this.btnAddFileMiddle.HoverBackColor = Color.White;
            this.btnAddFileMiddle.HoverBackgroundImage = null;
            this.btnAddFileMiddle.HoverBorderColor = Color.Transparent;
            this.btnAddFileMiddle.HoverForeColor = Color.FromArgb(99, 168, 235);
            this.btnAddFileMiddle.HoverImage = null;
            this.btnAddFileMiddle.ImageTextSpacing = 4;
            this.btnAddFileMiddle.Location = new Point(340, 299);
            this.btnAddFileMiddle.Margin = new Padding(1);
            this.btnAddFileMiddle.MinimumSize = new Size(200, 55);
            this.btnAddFileMiddle.Name = "btnAddFileMiddle";
            this.btnAddFileMiddle.NormalBackColor = Color.Transparent;
            this.btnAddFileMiddle.NormalBackgroundImage = null;
            this.btnAddFileMiddle.NormalBorderColor = Color.White;
            this.btnAddFileMiddle.NormalForeColor = Color.White;
            this.btnAddFileMiddle.NormalImage = null;
            this.btnAddFileMiddle.Padding = new Padding(30, 0, 30, 0);
            this.btnAddFileMiddle.PaddingExtra = new Padding(2);
            this.btnAddFileMiddle.Size = new Size(204, 59);
            this.btnAddFileMiddle.TabIndex = 1;
            this.btnAddFileMiddle.Text = "Add file";
            this.btnAddFileMiddle.TextAlign = ContentAlignment.MiddleRight;
            this.btnAddFileMiddle.TooltipText = null;
            this.btnAddFileMiddle.UseVisualStyleBackColor = false;
            this.btnAddFileMiddle.Click += new System.EventHandler(this.btnAddFile_Click);
            // 
            // tableLayoutPanelEx1
            // 
            this.tableLayoutPanelEx1.AutoSize = true;
            this.tableLayoutPanelEx1.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelEx1.BackgroundImageLayout = ImageLayout.Center;
            this.tableLayoutPanelEx1.BorderSides = AnchorStyles.None;
            this.tableLayoutPanelEx1.CellBorderPen = null;
            this.tableLayoutPanelEx1.ColumnCount = 3;
            this.tablePanelListAreaCover.SetColumnSpan(this.tableLayoutPanelEx1, 3);
            this.tableLayoutPanelEx1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tableLayoutPanelEx1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelEx1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tableLayoutPanelEx1.Controls.Add(this.lblAddFileMiddle, 1, 0);
            this.tableLayoutPanelEx1.CursorDefault = null;
            this.tableLayoutPanelEx1.Dock = DockStyle.Fill;
            this.tableLayoutPanelEx1.ExStyleTransparent = false;
            this.tableLayoutPanelEx1.Font = new Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx1.ForeColor = Color.Transparent;
            this.tableLayoutPanelEx1.Location = new Point(0, 203);
            this.tableLayoutPanelEx1.Margin = new Padding(0);
            this.tableLayoutPanelEx1.Name = "tableLayoutPanelEx1";
            this.tableLayoutPanelEx1.RowCount = 1;
            this.tableLayoutPanelEx1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanelEx1.RowStyles.Add(new RowStyle(SizeType.Absolute, 95F));
            this.tableLayoutPanelEx1.Size = new Size(885, 95);
            this.tableLayoutPanelEx1.TabIndex = 0;
            // 
            // lblAddFileMiddle
            // 
            this.lblAddFileMiddle.AutoSize = true;
            this.lblAddFileMiddle.BackgroundImageLayout = ImageLayout.Center;
            this.lblAddFileMiddle.BorderSides = AnchorStyles.None;
            this.lblAddFileMiddle.CursorDefault = null;
            this.lblAddFileMiddle.Dock = DockStyle.Fill;
            this.lblAddFileMiddle.ExStyleTransparent = false;
            this.lblAddFileMiddle.FlatStyle = FlatStyle.Flat;
            this.lblAddFileMiddle.Font = new Font("Microsoft YaHei UI", 24F, FontStyle.Italic);
            this.lblAddFileMiddle.ForeColor = Color.White;
            this.lblAddFileMiddle.Location = new Point(252, 1);
            this.lblAddFileMiddle.Margin = new Padding(1, 1, 1, 35);
            this.lblAddFileMiddle.Name = "lblAddFileMiddle";
            this.lblAddFileMiddle.Size = new Size(380, 59);
            this.lblAddFileMiddle.TabIndex = 0;
            this.lblAddFileMiddle.Text = "Drag Files to Start!";
            this.lblAddFileMiddle.TextAlign = ContentAlignment.MiddleCenter;
            // 
            // pnlHostConversions
            // 
            this.pnlHostConversions.AutoScroll = true;
            this.pnlHostConversions.BackColor = Color.FromArgb(249, 249, 249);
            this.pnlHostConversions.BackgroundImageLayout = ImageLayout.Center;
            this.pnlHostConversions.BorderSides = AnchorStyles.None;
            this.pnlHostConversions.ContextMenuStrip = this.menuConvertList;
            this.pnlHostConversions.Controls.Add(this.dgvConversions);
            this.pnlHostConversions.CursorDefault = null;
            this.pnlHostConversions.Dock = DockStyle.Fill;
            this.pnlHostConversions.ExStyleTransparent = false;
            this.pnlHostConversions.Font = new Font("Microsoft YaHei UI", 9F);
            this.pnlHostConversions.ForeColor = Color.Transparent;
            this.pnlHostConversions.Location = new Point(0, 562);
            this.pnlHostConversions.Margin = new Padding(0);
            this.pnlHostConversions.Name = "pnlHostConversions";
            this.pnlHostConversions.NoScrollToControl = true;
            this.pnlHostConversions.Size = new Size(885, 162);
            this.pnlHostConversions.TabIndex = 1;
            // 
            // dgvConversions
            // 
            this.dgvConversions.AllowDrop = true;
            this.dgvConversions.AllowUserToAddRows = false;
            this.dgvConversions.AllowUserToDeleteRows = false;
            this.dgvConversions.AllowUserToResizeColumns = false;
            this.dgvConversions.AllowUserToResizeRows = false;
            this.dgvConversions.AutoGenerateColumns = false;
            this.dgvConversions.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            this.dgvConversions.BackgroundColor = Color.FromArgb(249, 249, 249);
            this.dgvConversions.BorderStyle = BorderStyle.None;
            this.dgvConversions.CellBorderStyle = DataGridViewCellBorderStyle.None;
            this.dgvConversions.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvConversions.ColumnHeadersVisible = false;
            this.dgvConversions.Columns.AddRange(new DataGridViewColumn[] {
            fileInfoDataGridViewTextBoxColumn});
            this.dgvConversions.CursorDefault = null;
            this.dgvConversions.DataSource = this.conversionTaskBindingSource;
            dataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = Color.FromArgb(249, 249, 249);
            dataGridViewCellStyle1.Font = new Font("Microsoft YaHei UI", 9F);
            dataGridViewCellStyle1.ForeColor = Color.Transparent;
            dataGridViewCellStyle1.SelectionBackColor = Color.White;
            dataGridViewCellStyle1.SelectionForeColor = Color.FromArgb(102, 102, 102);
            dataGridViewCellStyle1.WrapMode = DataGridViewTriState.False;
            this.dgvConversions.DefaultCellStyle = dataGridViewCellStyle1;
            this.dgvConversions.Dock = DockStyle.Top;
            this.dgvConversions.EditMode = DataGridViewEditMode.EditProgrammatically;
            this.dgvConversions.ExStyleTransparent = false;
            this.dgvConversions.Location = new Point(0, 0);
            this.dgvConversions.Margin = new Padding(0);
            this.dgvConversions.Name = "dgvConversions";
            this.dgvConversions.ReadOnly = true;
            this.dgvConversions.RowHeadersVisible = false;
            this.dgvConversions.RowTemplate.DefaultCellStyle.ForeColor = Color.Black;
            this.dgvConversions.RowTemplate.DividerHeight = 1;
            this.dgvConversions.RowTemplate.Resizable = DataGridViewTriState.False;
            this.dgvConversions.ScrollBars = ScrollBars.None;
            this.dgvConversions.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.dgvConversions.ShowCellToolTips = false;
            this.dgvConversions.Size = new Size(885, 160);
            this.dgvConversions.TabIndex = 0;
            this.dgvConversions.CellMouseClick += new DataGridViewCellMouseEventHandler(this.dgvConversions_CellMouseClick);
            this.dgvConversions.CellMouseDown += new DataGridViewCellMouseEventHandler(this.dgvConversions_CellMouseDown);
            this.dgvConversions.CellMouseMove += new DataGridViewCellMouseEventHandler(this.dgvConversions_CellMouseMove);
            this.dgvConversions.CellPainting += new DataGridViewCellPaintingEventHandler(this.dgvConversions_CellPainting);
            this.dgvConversions.DataError += new DataGridViewDataErrorEventHandler(this.dgvConversions_DataError);
            this.dgvConversions.RowPostPaint += new DataGridViewRowPostPaintEventHandler(this.dgvConversions_RowPostPaint);
            this.dgvConversions.DragDrop += new DragEventHandler(this.dgvConversions_DragDrop);
            this.dgvConversions.DragEnter += new DragEventHandler(this.dgvConversions_DragEnter);
            this.dgvConversions.DragOver += new DragEventHandler(this.dgvConversions_DragOver);
            this.dgvConversions.DragLeave += new System.EventHandler(this.dgvConversions_DragLeave);
            this.dgvConversions.MouseLeave += new System.EventHandler(this.dgvConversions_MouseLeave);
            this.dgvConversions.MouseUp += new MouseEventHandler(this.dgvConversions_MouseUp);
            // 
            // conversionTaskBindingSource
            // 
            this.conversionTaskBindingSource.AllowNew = false;
            this.conversionTaskBindingSource.DataSource = typeof(Zenvitor.Utils.VideoConverter.Model.ConversionTask);
            this.conversionTaskBindingSource.CurrentChanged += new System.EventHandler(this.conversionTaskBindingSource_CurrentChanged);
            this.conversionTaskBindingSource.ListChanged += new ListChangedEventHandler(this.conversionTaskBindingSource_ListChanged);
            // 
            // tableLayoutPanelEx8
            // 
            this.tableLayoutPanelEx8.BackgroundImageLayout = ImageLayout.Center;
            this.tableLayoutPanelEx8.BorderColor = Color.FromArgb(214, 221, 229);
            this.tableLayoutPanelEx8.BorderSides = AnchorStyles.Top;
            this.tableLayoutPanelEx8.CellBorderPen = null;
            this.tableLayoutPanelEx8.ColumnCount = 3;
            this.tablePanel.SetColumnSpan(this.tableLayoutPanelEx8, 2);
            this.tableLayoutPanelEx8.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelEx8.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanelEx8.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelEx8.Controls.Add(this.labelEx2, 1, 0);
            this.tableLayoutPanelEx8.Controls.Add(this.labelEx1, 0, 0);
            this.tableLayoutPanelEx8.Controls.Add(this.imageCheckBox1, 2, 0);
            this.tableLayoutPanelEx8.CursorDefault = null;
            this.tableLayoutPanelEx8.Dock = DockStyle.Fill;
            this.tableLayoutPanelEx8.Enabled = false;
            this.tableLayoutPanelEx8.ExStyleTransparent = false;
            this.tableLayoutPanelEx8.Font = new Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx8.ForeColor = Color.Transparent;
            this.tableLayoutPanelEx8.Location = new Point(0, 966);
            this.tableLayoutPanelEx8.Margin = new Padding(0);
            this.tableLayoutPanelEx8.Name = "tableLayoutPanelEx8";
            this.tableLayoutPanelEx8.RowCount = 1;
            this.tableLayoutPanelEx8.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanelEx8.Size = new Size(1375, 34);
            this.tableLayoutPanelEx8.TabIndex = 7;
            this.tableLayoutPanelEx8.Visible = false;
            // 
            // labelEx2
            // 
            this.labelEx2.AutoSize = true;
            this.labelEx2.BackgroundImageLayout = ImageLayout.Center;
            this.labelEx2.BorderSides = AnchorStyles.None;
            this.labelEx2.CursorDefault = null;
            this.labelEx2.Dock = DockStyle.Fill;
            this.labelEx2.ExStyleTransparent = false;
            this.labelEx2.FlatStyle = FlatStyle.Flat;
            this.labelEx2.Font = new Font("Microsoft YaHei UI", 9F);
            this.labelEx2.ForeColor = Color.FromArgb(153, 153, 153);
            this.labelEx2.Location = new Point(86, 1);
            this.labelEx2.Margin = new Padding(1);
            this.labelEx2.Name = "labelEx2";
            this.labelEx2.Padding = new Padding(10, 0, 0, 0);
            this.labelEx2.Size = new Size(975, 32);
            this.labelEx2.TabIndex = 1;
            this.labelEx2.Text = "Ready";
            this.labelEx2.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // labelEx1
            // 
            this.labelEx1.AutoSize = true;
            this.labelEx1.BackgroundImageLayout = ImageLayout.Center;
            this.labelEx1.BorderSides = AnchorStyles.None;
            this.labelEx1.CursorDefault = null;
            this.labelEx1.Dock = DockStyle.Fill;
            this.labelEx1.ExStyleTransparent = false;
            this.labelEx1.FlatStyle = FlatStyle.Flat;
            this.labelEx1.Font = new Font("Microsoft YaHei UI", 9F);
            this.labelEx1.ForeColor = Color.FromArgb(153, 153, 153);
            this.labelEx1.Location = new Point(18, 1);
            this.labelEx1.Margin = new Padding(18, 1, 1, 1);
            this.labelEx1.Name = "labelEx1";
            this.labelEx1.Size = new Size(66, 32);
            this.labelEx1.TabIndex = 0;
            this.labelEx1.Text = "Job(s): 0";
            this.labelEx1.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // imageCheckBox1
            // 
            this.imageCheckBox1.AutoEllipsis = false;
            this.imageCheckBox1.AutoSize = true;
            this.imageCheckBox1.BackColor = Color.Empty;
            this.imageCheckBox1.BorderColor = Color.Empty;
            this.imageCheckBox1.DisableBackgroundImage = null;
            this.imageCheckBox1.DisableBackgroundImageChecked = null;
            this.imageCheckBox1.DisableImage = null;
            this.imageCheckBox1.DisableImageChecked = null;
            this.imageCheckBox1.Dock = DockStyle.Fill;
            this.imageCheckBox1.DownBackgroundImage = null;
            this.imageCheckBox1.DownBackgroundImageChecked = null;
            this.imageCheckBox1.DownImage = null;
            this.imageCheckBox1.DownImageChecked = null;
            this.imageCheckBox1.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.imageCheckBox1.FlatAppearance.BorderSize = 0;
            this.imageCheckBox1.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.imageCheckBox1.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.imageCheckBox1.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.imageCheckBox1).FlatStyle = FlatStyle.Flat;
            this.imageCheckBox1.Font = new Font("Microsoft YaHei UI", 9F);
            this.imageCheckBox1.ForeColor = Color.FromArgb(153, 153, 153);
            this.imageCheckBox1.HoverBackgroundImage = null;
            this.imageCheckBox1.HoverBackgroundImageChecked = null;
            this.imageCheckBox1.HoverImage = null;
            this.imageCheckBox1.HoverImageChecked = null;
            this.imageCheckBox1.ImageTextSpacing = 4;
            this.imageCheckBox1.Location = new Point(1062, 0);
            this.imageCheckBox1.Margin = new Padding(0, 0, 18, 0);
            this.imageCheckBox1.Name = "imageCheckBox1";
            this.imageCheckBox1.NormalBackgroundImage = null;
            this.imageCheckBox1.NormalBackgroundImageChecked = null;
            this.imageCheckBox1.NormalForeColor = Color.FromArgb(153, 153, 153);
            this.imageCheckBox1.NormalImage = null;
            this.imageCheckBox1.NormalImageChecked = null;
            this.imageCheckBox1.PaddingExtra = new Padding(2);
            this.imageCheckBox1.Size = new Size(295, 34);
            this.imageCheckBox1.TabIndex = 2;
            this.imageCheckBox1.Text = "Shutdown computer after conversion";
            this.imageCheckBox1.TextAlign = ContentAlignment.MiddleLeft;
            this.imageCheckBox1.TextChecked = null;
            this.imageCheckBox1.TooltipText = null;
            this.imageCheckBox1.TooltipTextChecked = null;
            this.imageCheckBox1.UseVisualStyleBackColor = false;
            // 
            // tsmiConvertPlay
            // 
            this.tsmiConvertPlay.BackColor = Color.White;
            this.tsmiConvertPlay.DownImage = null;
            this.tsmiConvertPlay.Font = new Font("Microsoft YaHei UI", 9F);
            this.tsmiConvertPlay.ForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertPlay.HoverBackColor = Color.FromArgb(243, 247, 250);
            this.tsmiConvertPlay.HoverForeColor = Color.FromArgb(99, 168, 235);
            this.tsmiConvertPlay.HoverImage = null;
            this.tsmiConvertPlay.Name = "tsmiConvertPlay";
            this.tsmiConvertPlay.NormalBackColor = Color.White;
            this.tsmiConvertPlay.NormalForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertPlay.NormalImage = null;
            this.tsmiConvertPlay.Padding = new Padding(0, 8, 0, 8);
            this.tsmiConvertPlay.ShortcutKeyDisplayString = "";
            this.tsmiConvertPlay.Size = new Size(200, 38);
            this.tsmiConvertPlay.Text = "preview";
            this.tsmiConvertPlay.Click += new System.EventHandler(this.tsmiConvertPlay_Click);
            // 
            // tsmiConvertEdit
            // 
            this.tsmiConvertEdit.BackColor = Color.White;
            this.tsmiConvertEdit.DownImage = null;
            this.tsmiConvertEdit.Font = new Font("Microsoft YaHei UI", 9F);
            this.tsmiConvertEdit.ForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertEdit.HoverBackColor = Color.FromArgb(243, 247, 250);
            this.tsmiConvertEdit.HoverForeColor = Color.FromArgb(99, 168, 235);
            this.tsmiConvertEdit.HoverImage = null;
            this.tsmiConvertEdit.ImageScaling = ToolStripItemImageScaling.None;
            this.tsmiConvertEdit.Name = "tsmiConvertEdit";
            this.tsmiConvertEdit.NormalBackColor = Color.White;
            this.tsmiConvertEdit.NormalForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertEdit.NormalImage = null;
            this.tsmiConvertEdit.Padding = new Padding(0, 8, 0, 8);
            this.tsmiConvertEdit.ShortcutKeyDisplayString = "";
            this.tsmiConvertEdit.Size = new Size(200, 38);
            this.tsmiConvertEdit.Text = "edit";
            this.tsmiConvertEdit.Click += new System.EventHandler(this.tsmiConvertEdit_Click);
            // 
            // tsmiConvertAdd
            // 
            this.tsmiConvertAdd.BackColor = Color.White;
            this.tsmiConvertAdd.DownImage = null;
            this.tsmiConvertAdd.Font = new Font("Microsoft YaHei UI", 9F);
            this.tsmiConvertAdd.ForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertAdd.HoverBackColor = Color.FromArgb(243, 247, 250);
            this.tsmiConvertAdd.HoverForeColor = Color.FromArgb(99, 168, 235);
            this.tsmiConvertAdd.HoverImage = null;
            this.tsmiConvertAdd.Name = "tsmiConvertAdd";
            this.tsmiConvertAdd.NormalBackColor = Color.White;
            this.tsmiConvertAdd.NormalForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertAdd.NormalImage = null;
            this.tsmiConvertAdd.Padding = new Padding(0, 8, 0, 8);
            this.tsmiConvertAdd.ShortcutKeyDisplayString = "";
            this.tsmiConvertAdd.Size = new Size(200, 38);
            this.tsmiConvertAdd.Text = "add files";
            this.tsmiConvertAdd.Click += new System.EventHandler(this.tsmiConvertAdd_Click);
            // 
            // tsmiConvertRemove
            // 
            this.tsmiConvertRemove.BackColor = Color.White;
            this.tsmiConvertRemove.DownImage = null;
            this.tsmiConvertRemove.Font = new Font("Microsoft YaHei UI", 9F);
            this.tsmiConvertRemove.ForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertRemove.HoverBackColor = Color.FromArgb(243, 247, 250);
            this.tsmiConvertRemove.HoverForeColor = Color.FromArgb(99, 168, 235);
            this.tsmiConvertRemove.HoverImage = null;
            this.tsmiConvertRemove.Name = "tsmiConvertRemove";
            this.tsmiConvertRemove.NormalBackColor = Color.White;
            this.tsmiConvertRemove.NormalForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertRemove.NormalImage = null;
            this.tsmiConvertRemove.Padding = new Padding(0, 8, 0, 8);
            this.tsmiConvertRemove.ShortcutKeyDisplayString = "";
            this.tsmiConvertRemove.Size = new Size(200, 38);
            this.tsmiConvertRemove.Text = "remove selected";
            this.tsmiConvertRemove.Click += new System.EventHandler(this.tsmiConvertRemove_Click);
            // 
            // tsmiConvertClear
            // 
            this.tsmiConvertClear.BackColor = Color.White;
            this.tsmiConvertClear.DownImage = null;
            this.tsmiConvertClear.Font = new Font("Microsoft YaHei UI", 9F);
            this.tsmiConvertClear.ForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertClear.HoverBackColor = Color.FromArgb(243, 247, 250);
            this.tsmiConvertClear.HoverForeColor = Color.FromArgb(99, 168, 235);
            this.tsmiConvertClear.HoverImage = null;
            this.tsmiConvertClear.Name = "tsmiConvertClear";
            this.tsmiConvertClear.NormalBackColor = Color.White;
            this.tsmiConvertClear.NormalForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertClear.NormalImage = null;
            this.tsmiConvertClear.Padding = new Padding(0, 8, 0, 8);
            this.tsmiConvertClear.ShortcutKeyDisplayString = "";
            this.tsmiConvertClear.Size = new Size(200, 38);
            this.tsmiConvertClear.Text = "clear";
            this.tsmiConvertClear.Click += new System.EventHandler(this.tsmiConvertClear_Click);
            // 
            // tsmiConvertOpen
            // 
            this.tsmiConvertOpen.BackColor = Color.White;
            this.tsmiConvertOpen.DownImage = null;
            this.tsmiConvertOpen.Font = new Font("Microsoft YaHei UI", 9F);
            this.tsmiConvertOpen.ForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertOpen.HoverBackColor = Color.FromArgb(243, 247, 250);
            this.tsmiConvertOpen.HoverForeColor = Color.FromArgb(99, 168, 235);
            this.tsmiConvertOpen.HoverImage = null;
            this.tsmiConvertOpen.Name = "tsmiConvertOpen";
            this.tsmiConvertOpen.NormalBackColor = Color.White;
            this.tsmiConvertOpen.NormalForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertOpen.NormalImage = null;
            this.tsmiConvertOpen.Padding = new Padding(0, 8, 0, 8);
            this.tsmiConvertOpen.ShortcutKeyDisplayString = "";
            this.tsmiConvertOpen.Size = new Size(200, 38);
            this.tsmiConvertOpen.Text = "open selected";
            this.tsmiConvertOpen.Click += new System.EventHandler(this.tsmiConvertOpen_Click);
            // 
            // tsmiConvertInfo
            // 
            this.tsmiConvertInfo.BackColor = Color.White;
            this.tsmiConvertInfo.DownImage = null;
            this.tsmiConvertInfo.Font = new Font("Microsoft YaHei UI", 9F);
            this.tsmiConvertInfo.ForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertInfo.HoverBackColor = Color.FromArgb(243, 247, 250);
            this.tsmiConvertInfo.HoverForeColor = Color.FromArgb(99, 168, 235);
            this.tsmiConvertInfo.HoverImage = null;
            this.tsmiConvertInfo.Name = "tsmiConvertInfo";
            this.tsmiConvertInfo.NormalBackColor = Color.White;
            this.tsmiConvertInfo.NormalForeColor = Color.FromArgb(102, 102, 102);
            this.tsmiConvertInfo.NormalImage = null;
            this.tsmiConvertInfo.Padding = new Padding(0, 8, 0, 8);
            this.tsmiConvertInfo.ShortcutKeyDisplayString = "";
            this.tsmiConvertInfo.Size = new Size(200, 38);
            this.tsmiConvertInfo.Text = "source info";
            this.tsmiConvertInfo.Click += new System.EventHandler(this.tsmiConvertInfo_Click);
            // 
            // dataGridViewTextBoxColumn1
            // 
            this.dataGridViewTextBoxColumn1.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            this.dataGridViewTextBoxColumn1.DataPropertyName = "FileInfo";
            this.dataGridViewTextBoxColumn1.HeaderText = "FileInfo";
            this.dataGridViewTextBoxColumn1.Name = "dataGridViewTextBoxColumn1";
            this.dataGridViewTextBoxColumn1.ReadOnly = true;
            this.dataGridViewTextBoxColumn1.Resizable = DataGridViewTriState.False;
            // 
            // fileInfoDataGridViewTextBoxColumn
            // 
            fileInfoDataGridViewTextBoxColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            fileInfoDataGridViewTextBoxColumn.DataPropertyName = "FileInfo";
            fileInfoDataGridViewTextBoxColumn.HeaderText = "FileInfo";
            fileInfoDataGridViewTextBoxColumn.Name = "fileInfoDataGridViewTextBoxColumn";
            fileInfoDataGridViewTextBoxColumn.ReadOnly = true;
            fileInfoDataGridViewTextBoxColumn.Resizable = DataGridViewTriState.False;
            // 
            // UserControlConvert
            // 
            this.AutoScaleDimensions = new SizeF(120F, 120F);
            this.AutoScaleMode = AutoScaleMode.Dpi;
            this.BackColor = Color.White;
            this.Controls.Add(this.tablePanel);
            this.DoubleBuffered = true;
            this.Margin = new Padding(0);
            this.Name = "UserControlConvert";
            this.Size = new Size(1375, 1000);
            this.menuConvertList.ResumeLayout(false);
            this.tablePanel.ResumeLayout(false);
            this.pnlTop.ResumeLayout(false);
            this.pnlTop.PerformLayout();
            this.pnlControlPanelProfile.ResumeLayout(false);
            this.pnlControlPanelProfile.PerformLayout();
            this.pnlOutputPath.ResumeLayout(false);
            this.pnlOutputPath.PerformLayout();
            ((ISupportInitialize)this.conversionParametersBindingSource).EndInit();
            this.tableLayoutPanelEx6.ResumeLayout(false);
            this.tableLayoutPanelEx6.PerformLayout();
            this.pnlControlPanelRight.ResumeLayout(false);
            this.pnlPlayer.ResumeLayout(false);
            ((ISupportInitialize)this.picPlayer).EndInit();
            this.pnlPlayerControler.ResumeLayout(false);
            this.pnlPlayerControler.PerformLayout();
            this.pnlControlPanelLeft.ResumeLayout(false);
            this.pnlControlPanelLeft.PerformLayout();
            this.tablePanelListArea.ResumeLayout(false);
            this.tablePanelListAreaCover.ResumeLayout(false);
            this.tablePanelListAreaCover.PerformLayout();
            this.tableLayoutPanelEx1.ResumeLayout(false);
            this.tableLayoutPanelEx1.PerformLayout();
            this.pnlHostConversions.ResumeLayout(false);
            ((ISupportInitialize)this.dgvConversions).EndInit();
            ((ISupportInitialize)this.conversionTaskBindingSource).EndInit();
            this.tableLayoutPanelEx8.ResumeLayout(false);
            this.tableLayoutPanelEx8.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
