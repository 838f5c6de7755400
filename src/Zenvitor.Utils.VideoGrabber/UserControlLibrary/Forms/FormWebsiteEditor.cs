/*
 * Shows a modal dialog where the user enters a website title and URL, in either add or edit mode,
 * and the caller reads the result from DialogResult, Title and Url. The constructor fixes the
 * mode, builds the controls, then binds each text box both ways to its property, so typed text
 * reaches Title and Url as it changes. OnLoad sizes the form and wires dragging before the base
 * Load runs. The OK, Cancel and close buttons each set DialogResult and close the form. Focus
 * changes on either text box repaint its host panel, whose Paint handler draws a coloured
 * underline.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq.Expressions;
using System.Windows.Forms;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;
using Zenvitor.Utils.VideoGrabber.Resources.Images;
using Zenvitor.Utils.VideoGrabber.Utilities;

namespace Zenvitor.Utils.VideoGrabber.UserControlLibrary.Forms
{
    /// <summary>
    /// A modal editor whose result is read from DialogResult, with Title and Url holding the
    /// entered values.
    /// </summary>
    internal class FormWebsiteEditor : FormBase
    {
        public FormWebsiteEditor(bool modeAdd = false)
        {
            // ModeAdd is set before InitializeComponent because the title text chosen in LoadText
            // depends on it, and it is get-only so the mode cannot change after construction.
            ModeAdd = modeAdd;

            InitializeComponent();

            // The bindings attach after InitializeComponent, since the text boxes must exist
            // first; OnPropertyChanged pushes each keystroke into Title and Url.
            BindingControlData();
        }

        #region Public Properties

        public bool ModeAdd { get; }
        /// <summary>
        /// Starts null and is written by the bound text box on each change, so after the dialog
        /// closes it holds the last typed text.
        /// </summary>
        private string _title;

        public string Title
        {
            get => _title;
            // SetProperty raises the change notice that the bound text box listens to; the lambda
            // names the property for that notice.
            set => this.SetProperty(ref _title, value, () => Title);
        }

        private string _url;

        public string Url
        {
            get => _url;
            set => this.SetProperty(ref _url, value, () => Url);
        }
        #endregion

        #region Loading

        protected override void LoadImages()
        {
            //初始化关闭按钮
            btnClose.NormalImage = Images.FormButtonCloseNormal;
            btnClose.HoverImage = Images.FormButtonCloseHover;
            btnClose.DownImage = Images.FormButtonCloseDown;
        }

        /// <summary>
        /// Assigning Text here also updates lblCaption, which is bound to the form's Text through
        /// formBindingSource with DataSourceUpdateMode.Never, so the label only reads it.
        /// </summary>
        protected override void LoadText()
        {
            //初始化文本
            Text = CallbackService.LanguageGet(ModeAdd ? "add_website" : "edit_website");
            btnClose.TooltipText = CallbackService.LanguageGet("main_tip_close");
            btnOK.Text = CallbackService.LanguageGet("ok");
            btnCancel.Text = CallbackService.LanguageGet("cancel");

            //设置提示信息
            txtTitle.SetCueBanner(CallbackService.LanguageGet("enter_title"), true);
            txtUrl.SetCueBanner(CallbackService.LanguageGet("enter_url"), true);
        }
        #endregion

        #region Initializing

        /// <summary>
        /// Each binding names this form's own property through an expression lambda, so the
        /// property name comes from code rather than a string.
        /// </summary>
        private void BindingControlData()
        {
            //标题文本框值同步
            txtTitle.AddDataBinding(control => control.Text, this, control => control.Title, true, DataSourceUpdateMode.OnPropertyChanged);

            //Url文本框值同步
            txtUrl.AddDataBinding(control => control.Text, this, control => control.Url, true, DataSourceUpdateMode.OnPropertyChanged);
        }

        protected override void OnLoad(EventArgs e)
        {
            // The size is set here in unscaled units, so for example 580 by 260 becomes 1160 by
            // 520 at 200% scaling.
            Size = DpiEx.GetScaledSize(580, 260);

            // Dragging is wired only when mouse events are enabled.
            if (!NoMouseEvent)
            {
                //窗体拖动
                SetMouseHandler(this, null, null);
            }

            // base.OnLoad comes last, so the Load event fires only after the size and the drag
            // handler are in place.
            base.OnLoad(e);
        }
        #endregion

        #region Event Handles

        /// <summary>
        /// The close button also serves as CancelButton, so Esc takes this path and gives Cancel.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // Title and Url already hold the typed text because the bindings update on every
            // change, so the caller can read them as soon as ShowDialog returns OK.
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Cancel does not clear Title or Url, so the caller must check DialogResult before
            // using them.
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void pnlHostTextBox_Paint(object sender, PaintEventArgs e)
        {
            // The same handler paints both host panels, so the sender is cast; a sender that is
            // not a Control draws nothing.
            var pnl = sender as Control;
            if (pnl != null)
            {
                var rect = pnl.ClientRectangle;
                var g = e.Graphics;
                g.SmoothingMode = SmoothingMode.AntiAlias;

                if (DpiEx.Scaled)
                {
                    // Half pixel offset keeps the scaled one-pixel line sharp at high DPI.
                    g.PixelOffsetMode = PixelOffsetMode.Half; //高DPI下绘图
                }

                // The underline turns blue while the panel holds focus and grey otherwise, with a
                // width of one pixel scaled to the DPI.
                using (var pen = new Pen(pnl.ContainsFocus ? Color.FromArgb(99, 168, 235) : Color.FromArgb(214, 221, 229), DpiEx.GetScaledValue(1, DpiEx.ScaleXY.X)))
                {
                    // The line sits at Bottom - 1 because ClientRectangle.Bottom is one past the
                    // last visible row.
                    g.DrawLine(pen, rect.Left, rect.Bottom - 1, rect.Right, rect.Bottom - 1);
                }
            }
        }

        /// <summary>
        /// This handles both Enter and Leave on each text box. Refreshing the host panel repaints
        /// its underline so the focus colour follows the caret.
        /// </summary>
        private void textBox_FocusChanged(object sender, EventArgs e)
        {
            var textBox = sender as Control;
            // The parent is the host panel whose Paint handler reads ContainsFocus; a text box
            // with no parent is skipped.
            if (textBox?.Parent != null)
            {
                (textBox.Parent).Refresh();
            }
        }
        #endregion

        protected override void Dispose(bool disposing)
        {
            // components owns formBindingSource, so disposing it releases the binding source;
            // base.Dispose then disposes the child controls.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// pnlBackground stacks four rows: title bar, title box, URL box, and the button row, which
        /// takes the remaining height. Sizes here are in 192-DPI units, as AutoScaleDimensions
        /// sets, and OnLoad then replaces the form size. The form Text and button labels set here
        /// are overwritten by LoadText. AcceptButton makes Enter act as OK.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.formBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.pnlBackground = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.pnlHostUrl = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.txtUrl = new Zenvitor.Utils.VideoConverter.Controls.Common.TextBoxEx();
            this.pnlHostTitle = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.txtTitle = new Zenvitor.Utils.VideoConverter.Controls.Common.TextBoxEx();
            this.pnlTitleBar = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.lblCaption = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.btnClose = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.tableLayoutPanelEx1 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.btnCancel = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.btnOK = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            ((System.ComponentModel.ISupportInitialize)(this.formBindingSource)).BeginInit();
            this.pnlBackground.SuspendLayout();
            this.pnlHostUrl.SuspendLayout();
            this.pnlHostTitle.SuspendLayout();
            this.pnlTitleBar.SuspendLayout();
            this.tableLayoutPanelEx1.SuspendLayout();
            this.SuspendLayout();
            // 
            // formBindingSource
            // 
            this.formBindingSource.AllowNew = false;
            this.formBindingSource.DataSource = this;
            this.formBindingSource.Position = 0;
            // 
            // pnlBackground
            // 
            this.pnlBackground.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlBackground.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlBackground.CellBorderPen = null;
            this.pnlBackground.ColumnCount = 1;
            this.pnlBackground.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlBackground.Controls.Add(this.pnlHostUrl, 0, 2);
            this.pnlBackground.Controls.Add(this.pnlHostTitle, 0, 1);
            this.pnlBackground.Controls.Add(this.pnlTitleBar, 0, 0);
            this.pnlBackground.Controls.Add(this.tableLayoutPanelEx1, 0, 3);
            this.pnlBackground.CursorDefault = null;
            this.pnlBackground.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlBackground.ExStyleTransparent = false;
            this.pnlBackground.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlBackground.ForeColor = System.Drawing.Color.Transparent;
            this.pnlBackground.Location = new System.Drawing.Point(0, 0);
            this.pnlBackground.Margin = new System.Windows.Forms.Padding(0);
            this.pnlBackground.Name = "pnlBackground";
            this.pnlBackground.RowCount = 4;
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlBackground.Size = new System.Drawing.Size(1120, 520);
            this.pnlBackground.TabIndex = 0;
            // 
            // pnlHostUrl
            // 
            this.pnlHostUrl.AutoSize = true;
            this.pnlHostUrl.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.pnlHostUrl.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlHostUrl.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlHostUrl.CellBorderPen = null;
            this.pnlHostUrl.ColumnCount = 1;
            this.pnlHostUrl.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlHostUrl.Controls.Add(this.txtUrl, 0, 0);
            this.pnlHostUrl.CursorDefault = null;
            this.pnlHostUrl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlHostUrl.ExStyleTransparent = false;
            this.pnlHostUrl.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlHostUrl.ForeColor = System.Drawing.Color.Transparent;
            this.pnlHostUrl.Location = new System.Drawing.Point(56, 269);
            this.pnlHostUrl.Margin = new System.Windows.Forms.Padding(56, 24, 56, 24);
            this.pnlHostUrl.Name = "pnlHostUrl";
            this.pnlHostUrl.Padding = new System.Windows.Forms.Padding(12);
            this.pnlHostUrl.RowCount = 1;
            this.pnlHostUrl.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlHostUrl.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 45F));
            this.pnlHostUrl.Size = new System.Drawing.Size(1008, 69);
            this.pnlHostUrl.TabIndex = 2;
            this.pnlHostUrl.Paint += new System.Windows.Forms.PaintEventHandler(this.pnlHostTextBox_Paint);
            // 
            // txtUrl
            // 
            this.txtUrl.BackColor = System.Drawing.Color.White;
            this.txtUrl.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.txtUrl.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtUrl.CursorDefault = null;
            this.txtUrl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtUrl.ExStyleTransparent = false;
            this.txtUrl.Font = new System.Drawing.Font("Microsoft YaHei UI", 12F);
            this.txtUrl.ForeColor = System.Drawing.Color.FromArgb(51, 51, 51);
            this.txtUrl.Location = new System.Drawing.Point(14, 14);
            this.txtUrl.Margin = new System.Windows.Forms.Padding(2);
            this.txtUrl.Name = "txtUrl";
            this.txtUrl.Size = new System.Drawing.Size(980, 41);
            this.txtUrl.TabIndex = 0;
            this.txtUrl.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.txtUrl.Enter += new System.EventHandler(this.textBox_FocusChanged);
            this.txtUrl.Leave += new System.EventHandler(this.textBox_FocusChanged);
            // 
            // pnlHostTitle
            // 
            this.pnlHostTitle.AutoSize = true;
            this.pnlHostTitle.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.pnlHostTitle.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlHostTitle.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlHostTitle.CellBorderPen = null;
            this.pnlHostTitle.ColumnCount = 1;
            this.pnlHostTitle.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlHostTitle.Controls.Add(this.txtTitle, 0, 0);
            this.pnlHostTitle.CursorDefault = null;
            this.pnlHostTitle.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlHostTitle.ExStyleTransparent = false;
            this.pnlHostTitle.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlHostTitle.ForeColor = System.Drawing.Color.Transparent;
            this.pnlHostTitle.Location = new System.Drawing.Point(56, 152);
            this.pnlHostTitle.Margin = new System.Windows.Forms.Padding(56, 24, 56, 24);
            this.pnlHostTitle.Name = "pnlHostTitle";
            this.pnlHostTitle.Padding = new System.Windows.Forms.Padding(12);
            this.pnlHostTitle.RowCount = 1;
            this.pnlHostTitle.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlHostTitle.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 45F));
            this.pnlHostTitle.Size = new System.Drawing.Size(1008, 69);
            this.pnlHostTitle.TabIndex = 1;
            this.pnlHostTitle.Paint += new System.Windows.Forms.PaintEventHandler(this.pnlHostTextBox_Paint);
            // 
            // txtTitle
            // 
            this.txtTitle.BackColor = System.Drawing.Color.White;
            this.txtTitle.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.txtTitle.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtTitle.CursorDefault = null;
            this.txtTitle.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtTitle.ExStyleTransparent = false;
            this.txtTitle.Font = new System.Drawing.Font("Microsoft YaHei UI", 12F);
            this.txtTitle.ForeColor = System.Drawing.Color.FromArgb(51, 51, 51);
            this.txtTitle.Location = new System.Drawing.Point(14, 14);
            this.txtTitle.Margin = new System.Windows.Forms.Padding(2);
            this.txtTitle.Name = "txtTitle";
            this.txtTitle.Size = new System.Drawing.Size(980, 41);
            this.txtTitle.TabIndex = 0;
            this.txtTitle.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.txtTitle.Enter += new System.EventHandler(this.textBox_FocusChanged);
            this.txtTitle.Leave += new System.EventHandler(this.textBox_FocusChanged);
            // 
            // pnlTitleBar
            // 
            this.pnlTitleBar.BackColor = System.Drawing.Color.White;
            this.pnlTitleBar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlTitleBar.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlTitleBar.CellBorderPen = null;
            this.pnlTitleBar.ColumnCount = 2;
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlTitleBar.Controls.Add(this.lblCaption, 0, 0);
            this.pnlTitleBar.Controls.Add(this.btnClose, 1, 0);
            this.pnlTitleBar.CursorDefault = null;
            this.pnlTitleBar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlTitleBar.ExStyleTransparent = false;
            this.pnlTitleBar.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlTitleBar.ForeColor = System.Drawing.Color.Transparent;
            this.pnlTitleBar.Location = new System.Drawing.Point(0, 0);
            this.pnlTitleBar.Margin = new System.Windows.Forms.Padding(0);
            this.pnlTitleBar.Name = "pnlTitleBar";
            this.pnlTitleBar.RowCount = 2;
            this.pnlTitleBar.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlTitleBar.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlTitleBar.Size = new System.Drawing.Size(1120, 128);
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
            this.lblCaption.Font = new System.Drawing.Font("Microsoft YaHei UI", 12F, System.Drawing.FontStyle.Bold);
            this.lblCaption.ForeColor = System.Drawing.Color.FromArgb(51, 51, 51);
            this.lblCaption.Location = new System.Drawing.Point(64, 0);
            this.lblCaption.Margin = new System.Windows.Forms.Padding(64, 0, 0, 0);
            this.lblCaption.Name = "lblCaption";
            this.pnlTitleBar.SetRowSpan(this.lblCaption, 2);
            this.lblCaption.Size = new System.Drawing.Size(992, 128);
            this.lblCaption.TabIndex = 0;
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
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
            this.btnClose.Location = new System.Drawing.Point(1056, 0);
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
            this.tableLayoutPanelEx1.Location = new System.Drawing.Point(0, 362);
            this.tableLayoutPanelEx1.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelEx1.Name = "tableLayoutPanelEx1";
            this.tableLayoutPanelEx1.RowCount = 1;
            this.tableLayoutPanelEx1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx1.Size = new System.Drawing.Size(1120, 158);
            this.tableLayoutPanelEx1.TabIndex = 3;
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
            this.btnCancel.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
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
            this.btnCancel.Location = new System.Drawing.Point(852, 48);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(16, 48, 56, 0);
            this.btnCancel.MinimumSize = new System.Drawing.Size(208, 56);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.NormalBackColor = System.Drawing.Color.White;
            this.btnCancel.NormalBackgroundImage = null;
            this.btnCancel.NormalBorderColor = System.Drawing.Color.FromArgb(214, 221, 229);
            this.btnCancel.NormalForeColor = System.Drawing.Color.FromArgb(85, 102, 118);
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
            this.btnOK.BackColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.btnOK.BorderColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.btnOK.BorderThickness = 1;
            this.btnOK.CornerRadius = new Zenvitor.CustomTypes.ArcRadiusF(6F);
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.DisableBackColor = System.Drawing.Color.FromArgb(128, 99, 168, 235);
            this.btnOK.DisableBackgroundImage = null;
            this.btnOK.DisableBorderColor = System.Drawing.Color.FromArgb(128, 99, 168, 235);
            this.btnOK.DisableForeColor = System.Drawing.Color.FromArgb(128, 255, 255, 255);
            this.btnOK.DisableImage = null;
            this.btnOK.Dock = System.Windows.Forms.DockStyle.Top;
            this.btnOK.DownBackColor = System.Drawing.Color.FromArgb(61, 142, 221);
            this.btnOK.DownBackgroundImage = null;
            this.btnOK.DownBorderColor = System.Drawing.Color.FromArgb(61, 142, 221);
            this.btnOK.DownImage = null;
            this.btnOK.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.btnOK.FlatAppearance.BorderSize = 0;
            this.btnOK.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOK.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnOK.ForeColor = System.Drawing.Color.White;
            this.btnOK.HoverBackColor = System.Drawing.Color.FromArgb(65, 151, 235);
            this.btnOK.HoverBackgroundImage = null;
            this.btnOK.HoverBorderColor = System.Drawing.Color.FromArgb(65, 151, 235);
            this.btnOK.HoverImage = null;
            this.btnOK.ImageTextSpacing = 4;
            this.btnOK.Location = new System.Drawing.Point(608, 48);
            this.btnOK.Margin = new System.Windows.Forms.Padding(16, 48, 16, 0);
            this.btnOK.MinimumSize = new System.Drawing.Size(208, 56);
            this.btnOK.Name = "btnOK";
            this.btnOK.NormalBackColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.btnOK.NormalBackgroundImage = null;
            this.btnOK.NormalBorderColor = System.Drawing.Color.FromArgb(99, 168, 235);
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
            // FormWebsiteEditor
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(1120, 520);
            this.Controls.Add(this.pnlBackground);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Margin = new System.Windows.Forms.Padding(2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormWebsiteEditor";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = "FormPresetSetting";
            ((System.ComponentModel.ISupportInitialize)(this.formBindingSource)).EndInit();
            this.pnlBackground.ResumeLayout(false);
            this.pnlBackground.PerformLayout();
            this.pnlHostUrl.ResumeLayout(false);
            this.pnlHostUrl.PerformLayout();
            this.pnlHostTitle.ResumeLayout(false);
            this.pnlHostTitle.PerformLayout();
            this.pnlTitleBar.ResumeLayout(false);
            this.tableLayoutPanelEx1.ResumeLayout(false);
            this.tableLayoutPanelEx1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        /// <summary>
        /// tableLayoutPanelEx1 puts OK and Cancel in its second and third columns, and its first
        /// column takes the spare width, which pushes both buttons to the right edge.
        /// </summary>
        private BindingSource formBindingSource;
        private TableLayoutPanelEx pnlBackground;
        private TableLayoutPanelEx pnlTitleBar;
        private LabelEx lblCaption;
        private ImageButton btnClose;
        private TableLayoutPanelEx tableLayoutPanelEx1;
        private ImageButton btnCancel;
        private ImageButton btnOK;
        private TableLayoutPanelEx pnlHostUrl;
        private TextBoxEx txtUrl;
        private TableLayoutPanelEx pnlHostTitle;
        private TextBoxEx txtTitle;


    }
}
