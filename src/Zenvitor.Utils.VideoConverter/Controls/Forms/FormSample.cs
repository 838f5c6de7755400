/*
 * Builds a dialog whose own title bar sits inside the client area: a top row with the icon,
 * caption, minimize, maximize toggle and close buttons, and a bottom row with OK and Cancel. A
 * BindingSource pointed at the form itself drives the caption text, and whether the icon, minimize
 * and maximize controls are shown and enabled, from Text, ShowIcon, MinimizeBox and MaximizeBox.
 * The maximize toggle sets WindowState, and WindowStateChanged sets the toggle back, so the two
 * stay in step. OK, Cancel and close each set DialogResult and then call Close.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.VideoConverter.Resources;
using Images = Zenvitor.Utils.VideoConverter.Resources.Images.Images;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.IconPack;
using Zenvitor.Utils.VideoConverter.Resources.Images;

namespace Zenvitor.Utils.VideoConverter.Controls.Forms
{
    /// <summary>
    /// Template dialog with a custom title bar. It returns OK or Cancel through DialogResult.
    /// </summary>
    public class FormSample : FormBase
    {
        /// <summary>
        /// Owns formBindingSource, which is created with this container, so Dispose frees the
        /// binding source through it.
        /// </summary>
        private IContainer components;
        private TableLayoutPanelEx pnlBackground;
        private TableLayoutPanelEx pnlTitleBar;
        private LabelEx lblCaption;
        private PictureBoxEx picIcon;
        private ImageButton btnMin;
        private ImageButton btnClose;
        private ImageCheckBox chkMax;
        private TableLayoutPanelEx tableLayoutPanelEx1;
        private ImageButton btnCancel;
        private ImageButton btnOK;
        /// <summary>
        /// Its DataSource is this form, so the bindings read the form's own properties;
        /// DataSourceUpdateMode.Never keeps the controls from writing back to the form.
        /// </summary>
        private BindingSource formBindingSource;

        public FormSample()
        {
            InitializeComponent();
            // Must run after InitializeComponent, because the handler it attaches uses chkMax.
            BindingControlData();
        }
        protected override void LoadImages()
        {
            // The icon is rebuilt at the scaled 16x16 size so it matches the screen DPI.
            picIcon.Image = new System.Drawing.Icon(IconHelper.EntryAssemblyIcon, DpiEx.GetScaledSize(16, 16)).ToBitmap();
            // Each title-bar button gets normal, hover and pressed images. chkMax also gets a
            // second set for its checked state, which is the maximized state.
            btnMin.NormalImage = Images.FormButtonMinimizeNormal;
            btnMin.HoverImage = Images.FormButtonMinimizeHover;
            btnMin.DownImage = Images.FormButtonMinimizeDown;
            chkMax.NormalImage = Images.FormButtonMaximizeNormal;
            chkMax.HoverImage = Images.FormButtonMaximizeHover;
            chkMax.DownImage = Images.FormButtonMaximizeDown;
            chkMax.NormalImageChecked = Images.FormButtonRestoreNormal;
            chkMax.HoverImageChecked = Images.FormButtonRestoreHover;
            chkMax.DownImageChecked = Images.FormButtonRestoreDown;
            btnClose.NormalImage = Images.FormButtonCloseNormal;
            btnClose.HoverImage = Images.FormButtonCloseHover;
            btnClose.DownImage = Images.FormButtonCloseDown;
        }

        protected override void LoadText()
        {
            // Replaces the designer's fixed "OK" and "Cancel" text with localized strings.
            btnOK.Text = Languages.Get("ok");
            btnCancel.Text = Languages.Get("cancel");
        }

        #region Control Event
        private void BindingControlData()
        {
            // Keeps the maximize/restore toggle in step with the window state however it changes.
            // Minimized is skipped so the toggle keeps its last state and shows correctly after a
            // restore.
            WindowStateChanged += (sender, args) =>
            {
                if (args.NewData != FormWindowState.Minimized)
                {
                    chkMax.SetChecked(args.NewData == FormWindowState.Maximized);
                }
            };
        }
        protected override void OnLoad(EventArgs e)
        {
            // The size is set before base.OnLoad so Load handlers see the DPI-scaled size.
            this.Size = DpiEx.GetScaledSize(320, 240);
            if (!NoMouseEvent) SetMouseHandler(this);
            base.OnLoad(e);
        }

        /// <summary>
        /// Sends WM_GETSYSMENU with a screen point at the icon's lower-left, packed into one int by
        /// MakeInt.
        /// </summary>
        private void picIcon_Click(object sender, EventArgs e)
        {
            if (sender is Control)
            {
                var location = ((Control)sender).PointToScreen(new System.Drawing.Point(((Control)sender).Left, ((Control)sender).Bottom));
                NativeMethods.SendMessage(new HandleRef(this, this.Handle), NativeMethods.WindowMessages.WM_GETSYSMENU, 0, MathExt.MakeInt(location.X, location.Y));
            }
        }

        /// <summary>
        /// Minimizes the top-most form in the Owner chain rather than this dialog, since Windows
        /// hides owned windows along with their owner. The dialog minimizes itself only when it has
        /// no owner.
        /// </summary>
        private void btnMin_Click(object sender, EventArgs e)
        {
            // Walks Owner up to the form that has no owner. For example, if this dialog is owned
            // by B and B by A, the loop moves to B, then to A, and stops because A.Owner is null,
            // so A is minimized.
            var form = Owner;
            while (form != null && form.Owner != null)
                form = form.Owner;
            if (form != null)
            {
                form.WindowState = FormWindowState.Minimized;
            }
            else WindowState = FormWindowState.Minimized;
        }

        private void chkMax_CheckedChanged(object sender, EventArgs e)
        {
            // The cast holds because chkMax is the only control wired to this handler.
            WindowState = ((ImageCheckBox)sender).Checked ? FormWindowState.Maximized : FormWindowState.Normal;
        }

        /// <summary>
        /// DialogResult is set before Close so the ShowDialog caller gets Cancel. Close is still
        /// needed when the form is shown modeless.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }
        private void btnOK_Click(object sender, EventArgs e)
        {
            // Pressing Enter also ends up here, because AcceptButton is btnOK.
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }
        #endregion

        protected override void Dispose(bool disposing)
        {
            // components is freed only on the Dispose path, not from a finalizer, and only if the
            // designer created it.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Layout and initialization are suspended while properties are set and resumed at the end,
        /// so the panels lay out once with their final settings. CancelButton is btnClose, so Esc
        /// runs btnClose_Click. The ClientSize of 1000x1080 is in 192-DPI design units, and OnLoad
        /// later replaces it with a scaled size.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new Container();
            this.pnlBackground = new TableLayoutPanelEx();
            this.pnlTitleBar = new TableLayoutPanelEx();
            this.lblCaption = new LabelEx();
            this.formBindingSource = new BindingSource(this.components);
            this.picIcon = new PictureBoxEx();
            this.btnMin = new ImageButton();
            this.btnClose = new ImageButton();
            this.chkMax = new ImageCheckBox();
            this.tableLayoutPanelEx1 = new TableLayoutPanelEx();
            this.btnCancel = new ImageButton();
            this.btnOK = new ImageButton();
            this.pnlBackground.SuspendLayout();
            this.pnlTitleBar.SuspendLayout();
            ((ISupportInitialize)(this.formBindingSource)).BeginInit();
            ((ISupportInitialize)(this.picIcon)).BeginInit();
            this.tableLayoutPanelEx1.SuspendLayout();
            this.SuspendLayout();
            // 
            // pnlBackground
            // 
            this.pnlBackground.BackgroundImageLayout = ImageLayout.Center;
            this.pnlBackground.BorderSides = AnchorStyles.None;
            this.pnlBackground.CellBorderPen = null;
            this.pnlBackground.ColumnCount = 1;
            this.pnlBackground.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.pnlBackground.Controls.Add(this.pnlTitleBar, 0, 0);
            this.pnlBackground.Controls.Add(this.tableLayoutPanelEx1, 0, 2);
            this.pnlBackground.CursorDefault = null;
            this.pnlBackground.Dock = DockStyle.Fill;
            this.pnlBackground.ExStyleTransparent = false;
            this.pnlBackground.Font = new Font("Microsoft YaHei UI", 9F);
            this.pnlBackground.ForeColor = Color.Transparent;
            this.pnlBackground.Location = new Point(0, 0);
            this.pnlBackground.Margin = new Padding(0);
            this.pnlBackground.Name = "pnlBackground";
            this.pnlBackground.RowCount = 3;
            this.pnlBackground.RowStyles.Add(new RowStyle());
            this.pnlBackground.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.pnlBackground.RowStyles.Add(new RowStyle());
            this.pnlBackground.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
            this.pnlBackground.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
            this.pnlBackground.Size = new Size(1000, 1080);
            this.pnlBackground.TabIndex = 0;
            // 
            // pnlTitleBar
            // 
            this.pnlTitleBar.BackColor = Color.FromArgb(72, 84, 100);
            this.pnlTitleBar.BackgroundImageLayout = ImageLayout.Center;
            this.pnlTitleBar.BorderSides = AnchorStyles.None;
            this.pnlTitleBar.CellBorderPen = null;
            this.pnlTitleBar.ColumnCount = 5;
            this.pnlTitleBar.ColumnStyles.Add(new ColumnStyle());
            this.pnlTitleBar.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.pnlTitleBar.ColumnStyles.Add(new ColumnStyle());
            this.pnlTitleBar.ColumnStyles.Add(new ColumnStyle());
            this.pnlTitleBar.ColumnStyles.Add(new ColumnStyle());
            this.pnlTitleBar.Controls.Add(this.lblCaption, 1, 0);
            this.pnlTitleBar.Controls.Add(this.picIcon, 0, 0);
            this.pnlTitleBar.Controls.Add(this.btnMin, 2, 0);
            this.pnlTitleBar.Controls.Add(this.btnClose, 4, 0);
            this.pnlTitleBar.Controls.Add(this.chkMax, 3, 0);
            this.pnlTitleBar.CursorDefault = null;
            this.pnlTitleBar.Dock = DockStyle.Fill;
            this.pnlTitleBar.ExStyleTransparent = false;
            this.pnlTitleBar.Font = new Font("Microsoft YaHei UI", 9F);
            this.pnlTitleBar.ForeColor = Color.Transparent;
            this.pnlTitleBar.Location = new Point(0, 0);
            this.pnlTitleBar.Margin = new Padding(0);
            this.pnlTitleBar.Name = "pnlTitleBar";
            this.pnlTitleBar.RowCount = 1;
            this.pnlTitleBar.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.pnlTitleBar.Size = new Size(1000, 64);
            this.pnlTitleBar.TabIndex = 4;
            // 
            // lblCaption
            // 
            this.lblCaption.AutoEllipsis = true;
            this.lblCaption.BackgroundImageLayout = ImageLayout.Center;
            this.lblCaption.BorderSides = AnchorStyles.None;
            this.lblCaption.CursorDefault = null;
            this.lblCaption.DataBindings.Add(new Binding("Text", this.formBindingSource, "Text", true, DataSourceUpdateMode.Never));
            this.lblCaption.Dock = DockStyle.Fill;
            this.lblCaption.ExStyleTransparent = false;
            this.lblCaption.FlatStyle = FlatStyle.Flat;
            this.lblCaption.Font = new Font("Microsoft YaHei UI", 9F);
            this.lblCaption.ForeColor = Color.FromArgb(216, 242, 254);
            this.lblCaption.Location = new Point(64, 0);
            this.lblCaption.Margin = new Padding(0);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new Size(744, 64);
            this.lblCaption.TabIndex = 0;
            this.lblCaption.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // formBindingSource
            // 
            this.formBindingSource.DataSource = this;
            this.formBindingSource.Position = 0;
            // 
            // picIcon
            // 
            this.picIcon.BackColor = Color.Transparent;
            this.picIcon.DataBindings.Add(new Binding("Enabled", this.formBindingSource, "ShowIcon", true, DataSourceUpdateMode.Never));
            this.picIcon.DataBindings.Add(new Binding("Visible", this.formBindingSource, "ShowIcon", true, DataSourceUpdateMode.Never));
            this.picIcon.Dock = DockStyle.Fill;
            this.picIcon.Font = new Font("Microsoft YaHei UI", 9F);
            this.picIcon.Image = null;
            this.picIcon.Location = new Point(0, 0);
            this.picIcon.Margin = new Padding(0);
            this.picIcon.Name = "picIcon";
            this.picIcon.Size = new Size(64, 64);
            this.picIcon.SizeMode = PictureBoxSizeMode.CenterImage;
            this.picIcon.TabIndex = 0;
            this.picIcon.TabStop = false;
            this.picIcon.Click += new EventHandler(this.picIcon_Click);
            // 
            // btnMin
            // 
            this.btnMin.BackColor = Color.Empty;
            this.btnMin.BorderColor = Color.Empty;
            this.btnMin.DataBindings.Add(new Binding("Enabled", this.formBindingSource, "MinimizeBox", true, DataSourceUpdateMode.Never));
            this.btnMin.DataBindings.Add(new Binding("Visible", this.formBindingSource, "MinimizeBox", true, DataSourceUpdateMode.Never));
            this.btnMin.DisableBackgroundImage = null;
            this.btnMin.DisableImage = null;
            this.btnMin.Dock = DockStyle.Fill;
            this.btnMin.DownBackgroundImage = null;
            this.btnMin.DownImage = null;
            this.btnMin.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnMin.FlatAppearance.BorderSize = 0;
            this.btnMin.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnMin.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnMin.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnMin).FlatStyle = FlatStyle.Flat;
            this.btnMin.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnMin.HoverBackgroundImage = null;
            this.btnMin.HoverImage = null;
            this.btnMin.ImageTextSpacing = 4;
            this.btnMin.Location = new Point(808, 0);
            this.btnMin.Margin = new Padding(0);
            this.btnMin.Name = "btnMin";
            this.btnMin.NormalBackgroundImage = null;
            this.btnMin.NormalImage = null;
            this.btnMin.PaddingExtra = new Padding(2);
            this.btnMin.Size = new Size(64, 64);
            this.btnMin.TabIndex = 1;
            this.btnMin.TooltipText = null;
            this.btnMin.UseVisualStyleBackColor = false;
            this.btnMin.Click += new EventHandler(this.btnMin_Click);
            // 
            // btnClose
            // 
            this.btnClose.BackColor = Color.Empty;
            this.btnClose.BorderColor = Color.Empty;
            this.btnClose.DialogResult = DialogResult.Cancel;
            this.btnClose.DisableBackgroundImage = null;
            this.btnClose.DisableImage = null;
            this.btnClose.Dock = DockStyle.Fill;
            this.btnClose.DownBackgroundImage = null;
            this.btnClose.DownImage = null;
            this.btnClose.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnClose.FlatAppearance.BorderSize = 0;
            this.btnClose.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnClose.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnClose.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnClose).FlatStyle = FlatStyle.Flat;
            this.btnClose.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnClose.HoverBackgroundImage = null;
            this.btnClose.HoverImage = null;
            this.btnClose.ImageTextSpacing = 4;
            this.btnClose.Location = new Point(936, 0);
            this.btnClose.Margin = new Padding(0);
            this.btnClose.Name = "btnClose";
            this.btnClose.NormalBackgroundImage = null;
            this.btnClose.NormalImage = null;
            this.btnClose.PaddingExtra = new Padding(2);
            this.btnClose.Size = new Size(64, 64);
            this.btnClose.TabIndex = 3;
            this.btnClose.TooltipText = null;
            this.btnClose.UseVisualStyleBackColor = false;
            this.btnClose.Click += new EventHandler(this.btnClose_Click);
            // 
            // chkMax
            // 
            this.chkMax.BackColor = Color.Empty;
            this.chkMax.BorderColor = Color.Empty;
            this.chkMax.DataBindings.Add(new Binding("Enabled", this.formBindingSource, "MaximizeBox", true, DataSourceUpdateMode.Never));
            this.chkMax.DataBindings.Add(new Binding("Visible", this.formBindingSource, "MaximizeBox", true, DataSourceUpdateMode.Never));
            this.chkMax.DisableBackgroundImage = null;
            this.chkMax.DisableBackgroundImageChecked = null;
            this.chkMax.DisableImage = null;
            this.chkMax.DisableImageChecked = null;
            this.chkMax.Dock = DockStyle.Fill;
            this.chkMax.DownBackgroundImage = null;
            this.chkMax.DownBackgroundImageChecked = null;
            this.chkMax.DownImage = null;
            this.chkMax.DownImageChecked = null;
            this.chkMax.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.chkMax.FlatAppearance.BorderSize = 0;
            this.chkMax.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.chkMax.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.chkMax.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.chkMax).FlatStyle = FlatStyle.Flat;
            this.chkMax.Font = new Font("Microsoft YaHei UI", 9F);
            this.chkMax.HoverBackgroundImage = null;
            this.chkMax.HoverBackgroundImageChecked = null;
            this.chkMax.HoverImage = null;
            this.chkMax.HoverImageChecked = null;
            this.chkMax.ImageTextSpacing = 4;
            this.chkMax.Location = new Point(872, 0);
            this.chkMax.Margin = new Padding(0);
            this.chkMax.Name = "chkMax";
            this.chkMax.NormalBackgroundImage = null;
            this.chkMax.NormalBackgroundImageChecked = null;
            this.chkMax.NormalImage = null;
            this.chkMax.NormalImageChecked = null;
            this.chkMax.PaddingExtra = new Padding(2);
            this.chkMax.Size = new Size(64, 64);
            this.chkMax.TabIndex = 2;
            this.chkMax.TextChecked = null;
            this.chkMax.TooltipText = null;
            this.chkMax.TooltipTextChecked = null;
            this.chkMax.UseVisualStyleBackColor = false;
            this.chkMax.CheckedChanged += new EventHandler(this.chkMax_CheckedChanged);
            // 
            // tableLayoutPanelEx1
            // 
            this.tableLayoutPanelEx1.BackgroundImageLayout = ImageLayout.Center;
            this.tableLayoutPanelEx1.BorderSides = AnchorStyles.None;
            this.tableLayoutPanelEx1.CellBorderPen = null;
            this.tableLayoutPanelEx1.ColumnCount = 3;
            this.tableLayoutPanelEx1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanelEx1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelEx1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelEx1.Controls.Add(this.btnCancel, 2, 0);
            this.tableLayoutPanelEx1.Controls.Add(this.btnOK, 1, 0);
            this.tableLayoutPanelEx1.CursorDefault = null;
            this.tableLayoutPanelEx1.Dock = DockStyle.Fill;
            this.tableLayoutPanelEx1.ExStyleTransparent = false;
            this.tableLayoutPanelEx1.Font = new Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx1.ForeColor = Color.Transparent;
            this.tableLayoutPanelEx1.Location = new Point(0, 950);
            this.tableLayoutPanelEx1.Margin = new Padding(0);
            this.tableLayoutPanelEx1.Name = "tableLayoutPanelEx1";
            this.tableLayoutPanelEx1.RowCount = 1;
            this.tableLayoutPanelEx1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanelEx1.Size = new Size(1000, 130);
            this.tableLayoutPanelEx1.TabIndex = 3;
            // 
            // btnCancel
            // 
            this.btnCancel.AutoEllipsis = false;
            this.btnCancel.AutoSize = true;
            this.btnCancel.BackColor = Color.White;
            this.btnCancel.BorderColor = Color.FromArgb(214, 221, 229);
            this.btnCancel.BorderThickness = 1;
            this.btnCancel.CornerRadius = new ArcRadiusF(6F);
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.DisableBackColor = Color.FromArgb(128, 243, 247, 250);
            this.btnCancel.DisableBackgroundImage = null;
            this.btnCancel.DisableBorderColor = Color.FromArgb(128, 214, 221, 229);
            this.btnCancel.DisableForeColor = Color.FromArgb(128, 85, 102, 118);
            this.btnCancel.DisableImage = null;
            this.btnCancel.Dock = DockStyle.Top;
            this.btnCancel.DownBackColor = Color.FromArgb(85, 102, 118);
            this.btnCancel.DownBackgroundImage = null;
            this.btnCancel.DownBorderColor = Color.FromArgb(85, 102, 118);
            this.btnCancel.DownForeColor = Color.White;
            this.btnCancel.DownImage = null;
            this.btnCancel.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnCancel.FlatAppearance.BorderSize = 0;
            this.btnCancel.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnCancel.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnCancel.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnCancel).FlatStyle = FlatStyle.Flat;
            this.btnCancel.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnCancel.ForeColor = Color.FromArgb(85, 102, 118);
            this.btnCancel.HoverBackColor = Color.FromArgb(214, 221, 229);
            this.btnCancel.HoverBackgroundImage = null;
            this.btnCancel.HoverImage = null;
            this.btnCancel.ImageTextSpacing = 4;
            this.btnCancel.Location = new Point(752, 32);
            this.btnCancel.Margin = new Padding(16, 32, 40, 0);
            this.btnCancel.MinimumSize = new Size(208, 56);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.NormalBackColor = Color.White;
            this.btnCancel.NormalBackgroundImage = null;
            this.btnCancel.NormalBorderColor = Color.FromArgb(214, 221, 229);
            this.btnCancel.NormalForeColor = Color.FromArgb(85, 102, 118);
            this.btnCancel.NormalImage = null;
            this.btnCancel.Padding = new Padding(16, 10, 16, 10);
            this.btnCancel.PaddingExtra = new Padding(0, 2, 0, 2);
            this.btnCancel.Size = new Size(208, 68);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.TooltipText = null;
            this.btnCancel.UseVisualStyleBackColor = false;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.AutoEllipsis = false;
            this.btnOK.AutoSize = true;
            this.btnOK.BackColor = Color.FromArgb(99, 168, 235);
            this.btnOK.BorderColor = Color.FromArgb(99, 168, 235);
            this.btnOK.BorderThickness = 1;
            this.btnOK.CornerRadius = new ArcRadiusF(6F);
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnOK.DisableBackColor = Color.FromArgb(128, 99, 168, 235);
            this.btnOK.DisableBackgroundImage = null;
            this.btnOK.DisableBorderColor = Color.FromArgb(128, 99, 168, 235);
            this.btnOK.DisableForeColor = Color.FromArgb(128, 255, 255, 255);
            this.btnOK.DisableImage = null;
            this.btnOK.Dock = DockStyle.Top;
            this.btnOK.DownBackColor = Color.FromArgb(61, 142, 221);
            this.btnOK.DownBackgroundImage = null;
            this.btnOK.DownBorderColor = Color.FromArgb(61, 142, 221);
            this.btnOK.DownImage = null;
            this.btnOK.FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            this.btnOK.FlatAppearance.BorderSize = 0;
            this.btnOK.FlatAppearance.CheckedBackColor = Color.Transparent;
            this.btnOK.FlatAppearance.MouseDownBackColor = Color.Transparent;
            this.btnOK.FlatAppearance.MouseOverBackColor = Color.Transparent;
            ((ButtonBase)this.btnOK).FlatStyle = FlatStyle.Flat;
            this.btnOK.Font = new Font("Microsoft YaHei UI", 9F);
            this.btnOK.ForeColor = Color.White;
            this.btnOK.HoverBackColor = Color.FromArgb(65, 151, 235);
            this.btnOK.HoverBackgroundImage = null;
            this.btnOK.HoverBorderColor = Color.FromArgb(65, 151, 235);
            this.btnOK.HoverImage = null;
            this.btnOK.ImageTextSpacing = 4;
            this.btnOK.Location = new Point(512, 32);
            this.btnOK.Margin = new Padding(16, 32, 16, 0);
            this.btnOK.MinimumSize = new Size(208, 56);
            this.btnOK.Name = "btnOK";
            this.btnOK.NormalBackColor = Color.FromArgb(99, 168, 235);
            this.btnOK.NormalBackgroundImage = null;
            this.btnOK.NormalBorderColor = Color.FromArgb(99, 168, 235);
            this.btnOK.NormalForeColor = Color.White;
            this.btnOK.NormalImage = null;
            this.btnOK.Padding = new Padding(16, 10, 16, 10);
            this.btnOK.PaddingExtra = new Padding(0, 2, 0, 2);
            this.btnOK.Size = new Size(208, 68);
            this.btnOK.TabIndex = 0;
            this.btnOK.Text = "OK";
            this.btnOK.TooltipText = null;
            this.btnOK.UseVisualStyleBackColor = false;
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            // 
            // FormSample
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new SizeF(192F, 192F);
            this.BackColor = Color.White;
            this.CancelButton = this.btnClose;
            this.ClientSize = new Size(1000, 1080);
            this.Controls.Add(this.pnlBackground);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormSample";
            this.ShowInTaskbar = false;
            this.Text = "FormSample";
            this.pnlBackground.ResumeLayout(false);
            this.pnlTitleBar.ResumeLayout(false);
            ((ISupportInitialize)(this.formBindingSource)).EndInit();
            ((ISupportInitialize)(this.picIcon)).EndInit();
            this.tableLayoutPanelEx1.ResumeLayout(false);
            this.tableLayoutPanelEx1.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
