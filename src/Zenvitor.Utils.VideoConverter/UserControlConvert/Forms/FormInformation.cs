/*
 * A borderless dialog that shows a media file's details as read-only monospaced text, with its own
 * title bar, minimize, maximize and close buttons, and a button that copies the text to the
 * clipboard. Setting FilePath loads the details once the controls exist, and the maximize check
 * box and the window state keep each other in step through WindowStateChanged and CheckedChanged.
 * The caption, icon and title buttons follow the form's own Text, ShowIcon, MinimizeBox and
 * MaximizeBox properties through a binding source whose data source is the form itself.
 */
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.IconPack;
using Zenvitor.Utils.VideoConverter.Resources.Images;
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.VideoConverter.Resources;
using Images = Zenvitor.Utils.VideoConverter.Resources.Images.Images;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    public class FormInformation : FormBase
    {
        #region Constructors

        /// <summary>
        /// InitializeComponent must run first, because BindingControlData sets the font on
        /// txtContent and reads chkMax in its handler, and both are created there.
        /// </summary>
        public FormInformation()
        {
            InitializeComponent();

            BindingControlData();
        }

        #endregion Constructors

        #region Fields

        /// <summary>
        /// Holds the last path passed to SetProperty, even when that file did not exist and no text
        /// was loaded.
        /// </summary>
        private string _filePath;

        #endregion Fields

        #region Properties

        public string FilePath
        {
            get { return _filePath; }
            set
            {
                // The file is read only when the path actually changes and exists, so assigning
                // the same path again does not reload it, and a missing file leaves the previous
                // text in place.
                if (SetProperty(ref _filePath, value, () => FilePath))
                {
                    if (File.Exists(FilePath))
                    {
                        txtContent.Text = CommonClass.GetMediaInformation(FilePath);
                        // Moving the caret to the start keeps the view at the top of the text.
                        txtContent.SelectionStart = 0;
                        // CanFocus is false before the window is visible, so a path set before
                        // showing fills the text without taking focus.
                        if (txtContent.CanFocus && !txtContent.ContainsFocus)
                            txtContent.Focus();
                    }
                }
            }
        }

        #endregion Properties

        #region Methods

        protected override void LoadImages()
        {
            // The 16 by 16 icon size is scaled for DPI like the window size.
            picIcon.Image = new Icon(IconHelper.EntryAssemblyIcon, DpiEx.GetScaledSize(16, 16)).ToBitmap();

            this.btnMin.NormalImage = Images.FormButtonMinimizeNormal;
            this.btnMin.HoverImage = Images.FormButtonMinimizeHover;
            this.btnMin.DownImage = Images.FormButtonMinimizeDown;

            this.chkMax.NormalImage = Images.FormButtonMaximizeNormal;
            this.chkMax.HoverImage = Images.FormButtonMaximizeHover;
            this.chkMax.DownImage = Images.FormButtonMaximizeDown;
            this.chkMax.NormalImageChecked = Images.FormButtonRestoreNormal;
            this.chkMax.HoverImageChecked = Images.FormButtonRestoreHover;
            this.chkMax.DownImageChecked = Images.FormButtonRestoreDown;

            this.btnClose.NormalImage = Images.FormButtonCloseNormal;
            this.btnClose.HoverImage = Images.FormButtonCloseHover;
            this.btnClose.DownImage = Images.FormButtonCloseDown;
        }

        protected override void LoadText()
        {
            // lblCaption is bound to the form's Text, so this caption also appears in the custom
            // title bar. The copy text goes on btnOK and the OK text goes on btnCancel.
            this.Text = Languages.Get("menu_infomation");
            this.btnOK.Text = Languages.Get("clipboard_copy");
            this.btnCancel.Text = Languages.Get("ok");
        }

        private void BindingControlData()
        {
            // This runs after InitializeComponent and so replaces the designer font, which keeps
            // the columns of the details text aligned.
            txtContent.Font = new Font(FontFamily.GenericMonospace, 9f);

            this.WindowStateChanged += (sender, args) =>
            {
                // Minimized is skipped so that the maximize button keeps its state while the
                // window is minimized and still shows it after a restore.
                if (args.NewData != FormWindowState.Minimized)
                    chkMax.SetChecked(args.NewData == FormWindowState.Maximized, false);
            };
        }

        protected override void OnLoad(EventArgs e)
        {
            // This is set before base.OnLoad so that the base load sees the DPI-scaled size rather
            // than the designer size.
            Size = DpiEx.GetScaledSize(960, 720);

            if (!NoMouseEvent)
                this.SetMouseHandler(this);

            base.OnLoad(e);
        }

        private void picIcon_Click(object sender, EventArgs e)
        {
            // PointToScreen is given the icon's Left and Bottom as a point inside the icon. With
            // the icon at 0,0 and 64 high this is (0,64), just below its lower-left corner, and
            // that screen point is sent with WM_GETSYSMENU through MakeInt.
            if (sender is Control ctrl)
            {
                var point = ctrl.PointToScreen(new Point(ctrl.Left, ctrl.Bottom));
                NativeMethods.SendMessage(new HandleRef(this, Handle), NativeMethods.WindowMessages.WM_GETSYSMENU, 0,
                    point.X.MakeInt(point.Y));
            }
        }

        private void btnMin_Click(object sender, EventArgs e)
        {
            // This dialog is not shown in the taskbar, so minimize goes to the top of the owner
            // chain. Only an unowned dialog minimizes itself.
            Form form = Owner;
            // With owners A owns B owns this dialog, Owner starts at B and the loop stops at A, so
            // A is minimized.
            while (form != null && form.Owner != null)
                form = form.Owner;

            if (form != null)
                form.WindowState = FormWindowState.Minimized;
            else
                WindowState = FormWindowState.Minimized;
        }

        private void chkMax_CheckedChanged(object sender, EventArgs e)
        {
            // Setting WindowState raises WindowStateChanged, whose handler sets chkMax to the same
            // state again with SetChecked(…, false).
            WindowState = ((ImageCheckBox)sender).Checked ? FormWindowState.Maximized : FormWindowState.Normal;
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            // The designer also gives btnClose DialogResult Cancel and makes it the CancelButton,
            // so Escape takes this path too.
            DialogResult = DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// Copying does not close the dialog. Only the close and OK buttons do, and both return
        /// Cancel.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            try
            {
                // Clipboard.SetText throws on empty text or when the clipboard cannot be opened.
                // Such failures are ignored and the dialog stays open.
                Clipboard.SetText(txtContent.Text);
            }
            catch
            {

            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Despite its name, this button is labelled OK and ends the dialog with Cancel, the
            // same as the close button.
            DialogResult = DialogResult.Cancel;
            Close();
        }

        #endregion Methods

        #region 代码由Designer管理

        /// <summary>
        /// components owns formBindingSource, so disposing it also releases the bindings that point
        /// at the form.
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        //NOTE: The following procedure is required by the Windows Form Designer.
        //Do not modify it using the code editor.
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            pnlBackground = new TableLayoutPanelEx();
            pnlTitleBar = new TableLayoutPanelEx();
            lblCaption = new LabelEx();
            formBindingSource = new System.Windows.Forms.BindingSource(components);
            picIcon = new PictureBoxEx();
            btnMin = new ImageButton();
            btnClose = new ImageButton();
            chkMax = new ImageCheckBox();
            tableLayoutPanelEx1 = new TableLayoutPanelEx();
            btnCancel = new ImageButton();
            btnOK = new ImageButton();
            txtContent = new TextBoxEx();
            pnlBackground.SuspendLayout();
            pnlTitleBar.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)formBindingSource).BeginInit();
            ((System.ComponentModel.ISupportInitialize)picIcon).BeginInit();
            tableLayoutPanelEx1.SuspendLayout();
            SuspendLayout();
            // 
            // pnlBackground
            // 
            pnlBackground.BackgroundImageLayout = ImageLayout.Center;
            pnlBackground.BorderSides = AnchorStyles.None;
            pnlBackground.CellBorderPen = null;
            pnlBackground.ColumnCount = 1;
            pnlBackground.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            pnlBackground.Controls.Add(pnlTitleBar, 0, 0);
            pnlBackground.Controls.Add(tableLayoutPanelEx1, 0, 2);
            pnlBackground.Controls.Add(txtContent, 0, 1);
            pnlBackground.CursorDefault = null;
            pnlBackground.Dock = DockStyle.Fill;
            pnlBackground.ExStyleTransparent = false;
            pnlBackground.Font = new Font("Microsoft YaHei UI", 9F);
            pnlBackground.ForeColor = Color.Transparent;
            pnlBackground.Location = new Point(0, 0);
            pnlBackground.Margin = new Padding(0);
            pnlBackground.Name = "pnlBackground";
            pnlBackground.RowCount = 3;
            pnlBackground.RowStyles.Add(new RowStyle());
            pnlBackground.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            pnlBackground.RowStyles.Add(new RowStyle());
            pnlBackground.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
            pnlBackground.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
            pnlBackground.Size = new Size(1590, 967);
            pnlBackground.TabIndex = 0;
            // 
            // pnlTitleBar
            // 
            pnlTitleBar.BackColor = Color.FromArgb(72, 84, 100);
            pnlTitleBar.BackgroundImageLayout = ImageLayout.Center;
            pnlTitleBar.BorderSides = AnchorStyles.None;
            pnlTitleBar.CellBorderPen = null;
            pnlTitleBar.ColumnCount = 5;
            pnlTitleBar.ColumnStyles.Add(new ColumnStyle());
            pnlTitleBar.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            pnlTitleBar.ColumnStyles.Add(new ColumnStyle());
            pnlTitleBar.ColumnStyles.Add(new ColumnStyle());
            pnlTitleBar.ColumnStyles.Add(new ColumnStyle());
            pnlTitleBar.Controls.Add(lblCaption, 1, 0);
            pnlTitleBar.Controls.Add(picIcon, 0, 0);
            pnlTitleBar.Controls.Add(btnMin, 2, 0);
            pnlTitleBar.Controls.Add(btnClose, 4, 0);
            pnlTitleBar.Controls.Add(chkMax, 3, 0);
            pnlTitleBar.CursorDefault = null;
            pnlTitleBar.Dock = DockStyle.Fill;
            pnlTitleBar.ExStyleTransparent = false;
            pnlTitleBar.Font = new Font("Microsoft YaHei UI", 9F);
            pnlTitleBar.ForeColor = Color.Transparent;
            pnlTitleBar.Location = new Point(0, 0);
            pnlTitleBar.Margin = new Padding(0);
            pnlTitleBar.Name = "pnlTitleBar";
            pnlTitleBar.RowCount = 1;
            pnlTitleBar.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            pnlTitleBar.Size = new Size(1590, 64);
            pnlTitleBar.TabIndex = 0;
            // 
            // lblCaption
            // 
            lblCaption.AutoEllipsis = true;
            lblCaption.BackgroundImageLayout = ImageLayout.Center;
            lblCaption.BorderSides = AnchorStyles.None;
            lblCaption.CursorDefault = null;
            lblCaption.DataBindings.Add(new Binding("Text", formBindingSource, "Text", true, DataSourceUpdateMode.Never));
            lblCaption.Dock = DockStyle.Fill;
            lblCaption.ExStyleTransparent = false;
            lblCaption.FlatStyle = FlatStyle.Flat;
            lblCaption.Font = new Font("Microsoft YaHei UI", 9F);
            lblCaption.ForeColor = Color.FromArgb(216, 242, 254);
            lblCaption.Location = new Point(64, 0);
            lblCaption.Margin = new Padding(0);
            lblCaption.Name = "lblCaption";
            lblCaption.Size = new Size(1334, 64);
            lblCaption.TabIndex = 0;
            lblCaption.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // formBindingSource
            // 
            formBindingSource.DataSource = this;
            formBindingSource.Position = 0;
            // 
            // picIcon
            // 
            picIcon.BackColor = Color.Transparent;
            picIcon.DataBindings.Add(new Binding("Enabled", formBindingSource, "ShowIcon", true, DataSourceUpdateMode.Never));
            picIcon.DataBindings.Add(new Binding("Visible", formBindingSource, "ShowIcon", true, DataSourceUpdateMode.Never));
            picIcon.Dock = DockStyle.Fill;
            picIcon.Font = new Font("Microsoft YaHei UI", 9F);
            picIcon.Image = null;
            picIcon.Location = new Point(0, 0);
            picIcon.Margin = new Padding(0);
            picIcon.Name = "picIcon";
            picIcon.Size = new Size(64, 64);
            picIcon.SizeMode = PictureBoxSizeMode.CenterImage;
            picIcon.TabIndex = 0;
            picIcon.TabStop = false;
            picIcon.Click += picIcon_Click;
            // 
            // btnMin
            // 
            btnMin.BackColor = Color.Empty;
            btnMin.BorderColor = Color.Empty;
            btnMin.DataBindings.Add(new Binding("Enabled", formBindingSource, "MinimizeBox", true, DataSourceUpdateMode.Never));
            btnMin.DataBindings.Add(new Binding("Visible", formBindingSource, "MinimizeBox", true, DataSourceUpdateMode.Never));
            btnMin.DisableBackgroundImage = null;
            btnMin.DisableImage = null;
            btnMin.Dock = DockStyle.Fill;
            btnMin.DownBackgroundImage = null;
            btnMin.DownImage = null;
            btnMin.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            btnMin.FlatAppearance.BorderSize = 0;
            btnMin.FlatAppearance.CheckedBackColor = Color.Transparent;
            btnMin.FlatAppearance.MouseDownBackColor = Color.Transparent;
            btnMin.FlatAppearance.MouseOverBackColor = Color.Transparent;
            btnMin.FlatStyle = FlatStyle.Flat;
            btnMin.Font = new Font("Microsoft YaHei UI", 9F);
            btnMin.HoverBackgroundImage = null;
            btnMin.HoverImage = null;
            btnMin.ImageTextSpacing = 4;
            btnMin.Location = new Point(1398, 0);
            btnMin.Margin = new Padding(0);
            btnMin.Name = "btnMin";
            btnMin.NormalBackgroundImage = null;
            btnMin.NormalImage = null;
            btnMin.PaddingExtra = new Padding(2);
            btnMin.Size = new Size(64, 64);
            btnMin.TabIndex = 1;
            btnMin.TooltipText = null;
            btnMin.UseVisualStyleBackColor = false;
            btnMin.Click += btnMin_Click;
            // 
            // btnClose
            // 
            btnClose.BackColor = Color.Empty;
            btnClose.BorderColor = Color.Empty;
            btnClose.DialogResult = DialogResult.Cancel;
            btnClose.DisableBackgroundImage = null;
            btnClose.DisableImage = null;
            btnClose.Dock = DockStyle.Fill;
            btnClose.DownBackgroundImage = null;
            btnClose.DownImage = null;
            btnClose.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            btnClose.FlatAppearance.BorderSize = 0;
            btnClose.FlatAppearance.CheckedBackColor = Color.Transparent;
            btnClose.FlatAppearance.MouseDownBackColor = Color.Transparent;
            btnClose.FlatAppearance.MouseOverBackColor = Color.Transparent;
            btnClose.FlatStyle = FlatStyle.Flat;
            btnClose.Font = new Font("Microsoft YaHei UI", 9F);
            btnClose.HoverBackgroundImage = null;
            btnClose.HoverImage = null;
            btnClose.ImageTextSpacing = 4;
            btnClose.Location = new Point(1526, 0);
            btnClose.Margin = new Padding(0);
            btnClose.Name = "btnClose";
            btnClose.NormalBackgroundImage = null;
            btnClose.NormalImage = null;
            btnClose.PaddingExtra = new Padding(2);
            btnClose.Size = new Size(64, 64);
            btnClose.TabIndex = 3;
            btnClose.TooltipText = null;
            btnClose.UseVisualStyleBackColor = false;
            btnClose.Click += btnClose_Click;
            // 
            // chkMax
            // 
            chkMax.BackColor = Color.Empty;
            chkMax.BorderColor = Color.Empty;
            chkMax.DataBindings.Add(new Binding("Enabled", formBindingSource, "MaximizeBox", true, DataSourceUpdateMode.Never));
            chkMax.DataBindings.Add(new Binding("Visible", formBindingSource, "MaximizeBox", true, DataSourceUpdateMode.Never));
            chkMax.DisableBackgroundImage = null;
            chkMax.DisableBackgroundImageChecked = null;
            chkMax.DisableImage = null;
            chkMax.DisableImageChecked = null;
            chkMax.Dock = DockStyle.Fill;
            chkMax.DownBackgroundImage = null;
            chkMax.DownBackgroundImageChecked = null;
            chkMax.DownImage = null;
            chkMax.DownImageChecked = null;
            chkMax.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            chkMax.FlatAppearance.BorderSize = 0;
            chkMax.FlatAppearance.CheckedBackColor = Color.Transparent;
            chkMax.FlatAppearance.MouseDownBackColor = Color.Transparent;
            chkMax.FlatAppearance.MouseOverBackColor = Color.Transparent;
            chkMax.FlatStyle = FlatStyle.Flat;
            chkMax.Font = new Font("Microsoft YaHei UI", 9F);
            chkMax.HoverBackgroundImage = null;
            chkMax.HoverBackgroundImageChecked = null;
            chkMax.HoverImage = null;
            chkMax.HoverImageChecked = null;
            chkMax.ImageTextSpacing = 4;
            chkMax.Location = new Point(1462, 0);
            chkMax.Margin = new Padding(0);
            chkMax.Name = "chkMax";
            chkMax.NormalBackgroundImage = null;
            chkMax.NormalBackgroundImageChecked = null;
            chkMax.NormalImage = null;
            chkMax.NormalImageChecked = null;
            chkMax.PaddingExtra = new Padding(2);
            chkMax.Size = new Size(64, 64);
            chkMax.TabIndex = 2;
            chkMax.TextChecked = null;
            chkMax.TooltipText = null;
            chkMax.TooltipTextChecked = null;
            chkMax.UseVisualStyleBackColor = false;
            chkMax.CheckedChanged += chkMax_CheckedChanged;
            // 
            // tableLayoutPanelEx1
            // 
            tableLayoutPanelEx1.BackgroundImageLayout = ImageLayout.Center;
            tableLayoutPanelEx1.BorderSides = AnchorStyles.None;
            tableLayoutPanelEx1.CellBorderPen = null;
            tableLayoutPanelEx1.ColumnCount = 3;
            tableLayoutPanelEx1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            tableLayoutPanelEx1.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanelEx1.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanelEx1.Controls.Add(btnCancel, 2, 0);
            tableLayoutPanelEx1.Controls.Add(btnOK, 1, 0);
            tableLayoutPanelEx1.CursorDefault = null;
            tableLayoutPanelEx1.Dock = DockStyle.Fill;
            tableLayoutPanelEx1.ExStyleTransparent = false;
            tableLayoutPanelEx1.Font = new Font("Microsoft YaHei UI", 9F);
            tableLayoutPanelEx1.ForeColor = Color.Transparent;
            tableLayoutPanelEx1.Location = new Point(0, 837);
            tableLayoutPanelEx1.Margin = new Padding(0);
            tableLayoutPanelEx1.Name = "tableLayoutPanelEx1";
            tableLayoutPanelEx1.RowCount = 1;
            tableLayoutPanelEx1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            tableLayoutPanelEx1.Size = new Size(1590, 130);
            tableLayoutPanelEx1.TabIndex = 2;
            // 
            // btnCancel
            // 
            btnCancel.AutoEllipsis = false;
            btnCancel.AutoSize = true;
            btnCancel.BackColor = Color.White;
            btnCancel.BorderColor = Color.FromArgb(214, 221, 229);
            btnCancel.BorderThickness = 1;
            btnCancel.CornerRadius = new CustomTypes.ArcRadiusF(6F);
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.DisableBackColor = Color.FromArgb(128, 243, 247, 250);
            btnCancel.DisableBackgroundImage = null;
            btnCancel.DisableBorderColor = Color.FromArgb(128, 214, 221, 229);
            btnCancel.DisableForeColor = Color.FromArgb(128, 85, 102, 118);
            btnCancel.DisableImage = null;
            btnCancel.Dock = DockStyle.Top;
            btnCancel.DownBackColor = Color.FromArgb(85, 102, 118);
            btnCancel.DownBackgroundImage = null;
            btnCancel.DownBorderColor = Color.FromArgb(85, 102, 118);
            btnCancel.DownForeColor = Color.White;
            btnCancel.DownImage = null;
            btnCancel.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            btnCancel.FlatAppearance.BorderSize = 0;
            btnCancel.FlatAppearance.CheckedBackColor = Color.Transparent;
            btnCancel.FlatAppearance.MouseDownBackColor = Color.Transparent;
            btnCancel.FlatAppearance.MouseOverBackColor = Color.Transparent;
            btnCancel.FlatStyle = FlatStyle.Flat;
            btnCancel.Font = new Font("Microsoft YaHei UI", 9F);
            btnCancel.ForeColor = Color.FromArgb(85, 102, 118);
            btnCancel.HoverBackColor = Color.FromArgb(214, 221, 229);
            btnCancel.HoverBackgroundImage = null;
            btnCancel.HoverImage = null;
            btnCancel.ImageTextSpacing = 4;
            btnCancel.Location = new Point(1338, 32);
            btnCancel.Margin = new Padding(16, 32, 40, 0);
            btnCancel.MinimumSize = new Size(208, 56);
            btnCancel.Name = "btnCancel";
            btnCancel.NormalBackColor = Color.White;
            btnCancel.NormalBackgroundImage = null;
            btnCancel.NormalBorderColor = Color.FromArgb(214, 221, 229);
            btnCancel.NormalForeColor = Color.FromArgb(85, 102, 118);
            btnCancel.NormalImage = null;
            btnCancel.Padding = new Padding(16, 8, 16, 8);
            btnCancel.PaddingExtra = new Padding(2);
            btnCancel.Size = new Size(212, 64);
            btnCancel.TabIndex = 1;
            btnCancel.Text = "OK";
            btnCancel.TooltipText = null;
            btnCancel.UseVisualStyleBackColor = false;
            btnCancel.Click += btnCancel_Click;
            // 
            // btnOK
            // 
            btnOK.AutoEllipsis = false;
            btnOK.AutoSize = true;
            btnOK.BackColor = Color.FromArgb(99, 168, 235);
            btnOK.BorderColor = Color.FromArgb(99, 168, 235);
            btnOK.BorderThickness = 1;
            btnOK.CornerRadius = new CustomTypes.ArcRadiusF(6F);
            btnOK.DisableBackColor = Color.FromArgb(128, 99, 168, 235);
            btnOK.DisableBackgroundImage = null;
            btnOK.DisableBorderColor = Color.FromArgb(128, 99, 168, 235);
            btnOK.DisableForeColor = Color.FromArgb(128, 255, 255, 255);
            btnOK.DisableImage = null;
            btnOK.Dock = DockStyle.Top;
            btnOK.DownBackColor = Color.FromArgb(61, 142, 221);
            btnOK.DownBackgroundImage = null;
            btnOK.DownBorderColor = Color.FromArgb(61, 142, 221);
            btnOK.DownImage = null;
            btnOK.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            btnOK.FlatAppearance.BorderSize = 0;
            btnOK.FlatAppearance.CheckedBackColor = Color.Transparent;
            btnOK.FlatAppearance.MouseDownBackColor = Color.Transparent;
            btnOK.FlatAppearance.MouseOverBackColor = Color.Transparent;
            btnOK.FlatStyle = FlatStyle.Flat;
            btnOK.Font = new Font("Microsoft YaHei UI", 9F);
            btnOK.ForeColor = Color.White;
            btnOK.HoverBackColor = Color.FromArgb(65, 151, 235);
            btnOK.HoverBackgroundImage = null;
            btnOK.HoverBorderColor = Color.FromArgb(65, 151, 235);
            btnOK.HoverImage = null;
            btnOK.ImageTextSpacing = 4;
            btnOK.Location = new Point(1094, 32);
            btnOK.Margin = new Padding(16, 32, 16, 0);
            btnOK.MinimumSize = new Size(208, 56);
            btnOK.Name = "btnOK";
            btnOK.NormalBackColor = Color.FromArgb(99, 168, 235);
            btnOK.NormalBackgroundImage = null;
            btnOK.NormalBorderColor = Color.FromArgb(99, 168, 235);
            btnOK.NormalForeColor = Color.White;
            btnOK.NormalImage = null;
            btnOK.Padding = new Padding(16, 8, 16, 8);
            btnOK.PaddingExtra = new Padding(2);
            btnOK.Size = new Size(212, 64);
            btnOK.TabIndex = 0;
            btnOK.Text = "Copy";
            btnOK.TooltipText = null;
            btnOK.UseVisualStyleBackColor = false;
            btnOK.Click += btnOK_Click;
            // 
            // txtContent
            // 
            txtContent.BackColor = Color.Transparent;
            txtContent.BackgroundImageLayout = ImageLayout.Center;
            txtContent.BorderColor = Color.DodgerBlue;
            txtContent.CursorDefault = null;
            txtContent.Dock = DockStyle.Fill;
            txtContent.ExStyleTransparent = false;
            txtContent.Font = new Font("Microsoft YaHei UI", 9F);
            txtContent.Location = new Point(40, 104);
            txtContent.Margin = new Padding(40, 40, 40, 2);
            txtContent.Multiline = true;
            txtContent.Name = "txtContent";
            txtContent.ReadOnly = true;
            txtContent.ScrollBars = ScrollBars.Both;
            txtContent.Size = new Size(1510, 731);
            txtContent.TabIndex = 1;
            txtContent.WordWrap = false;
            // 
            // FormInformation
            // 
            AutoScaleDimensions = new SizeF(192F, 192F);
            BackColor = Color.White;
            CancelButton = btnClose;
            ClientSize = new Size(1590, 967);
            Controls.Add(pnlBackground);
            Margin = new Padding(2, 2, 2, 2);
            Name = "FormInformation";
            ShowInTaskbar = false;
            Text = "FormSample";
            pnlBackground.ResumeLayout(false);
            pnlBackground.PerformLayout();
            pnlTitleBar.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)formBindingSource).EndInit();
            ((System.ComponentModel.ISupportInitialize)picIcon).EndInit();
            tableLayoutPanelEx1.ResumeLayout(false);
            tableLayoutPanelEx1.PerformLayout();
            ResumeLayout(false);
        }

        private TableLayoutPanelEx pnlBackground;
        private TableLayoutPanelEx pnlTitleBar;
        private LabelEx lblCaption;
        private PictureBoxEx picIcon;
        private ImageButton btnMin;
        private ImageButton btnClose;
        private ImageCheckBox chkMax;
        /// <summary>
        /// Lays out the bottom row: a stretching empty first column pushes btnOK and btnCancel to
        /// the right edge.
        /// </summary>
        private TableLayoutPanelEx tableLayoutPanelEx1;
        private ImageButton btnCancel;
        private ImageButton btnOK;
        /// <summary>
        /// Its data source is the form itself, and every binding on it uses
        /// DataSourceUpdateMode.Never. Changes flow only from the form's properties to the
        /// controls.
        /// </summary>
        private System.Windows.Forms.BindingSource formBindingSource;
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// ReadOnly and multiline, with word wrap off and both scroll bars on, so long lines scroll
        /// sideways and do not wrap.
        /// </summary>
        private TextBoxEx txtContent;

        #endregion
    }
}
