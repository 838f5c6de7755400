namespace Zenvitor.Utils.VideoConverter.Controls.Forms.NoActive
{
    using System.ComponentModel;
    using System.Windows.Forms;
    using Base;
    using CustomTypes;

    public partial class FormWithTriangleBackground : FormBase
    {
        protected readonly TriangleBackground BackgroundForm;

        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private IContainer components = null;

        public FormWithTriangleBackground()
            : base()
        {
            this.InitializeComponent();

            this.BackgroundForm = new TriangleBackground(this, true);
        }

        protected override ArcRadiusF CornerRadius
        {
            get { return ArcRadiusF.Empty; }
        }

        protected override ShadowType UseShadowType
        {
            get { return ShadowType.Custom; }
        }

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams ps = base.CreateParams;
                // WS_POPUP
                ps.Style |= unchecked((int)0x80000000);
                // WS_EX_NOACTIVATE
                ps.ExStyle |= 0x08000000;
                return ps;
            }
        }

        protected override void OnLocationChanged(System.EventArgs e)
        {
            base.OnLocationChanged(e);

            this.BackgroundForm.Bounds = new System.Drawing.Rectangle(new System.Drawing.Point(this.Location.X - this.BackgroundForm.Thickness.Left, this.Location.Y - this.BackgroundForm.Thickness.Top), new System.Drawing.Size(this.Width + this.BackgroundForm.Thickness.Horizontal, this.Height + this.BackgroundForm.Thickness.Vertical));
        }

        protected override void OnVisibleChanged(System.EventArgs e)
        {
            base.OnVisibleChanged(e);

            this.BackgroundForm.Visible = this.Visible;
            if (this.Visible)
            {
                this.BackgroundForm.Refresh();
            }
        }

        protected override void OnDeactivate(System.EventArgs e)
        {
            base.OnDeactivate(e);

            this.Hide();
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            this.BackgroundForm.Close();

            base.OnFormClosed(e);
        }

        public virtual void SetLocation(System.Drawing.Point bottomCenter)
        {
            this.Location = new System.Drawing.Point(bottomCenter.X - this.Width / 2, bottomCenter.Y - this.BackgroundForm.Thickness.Bottom - this.Height);
        }

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (this.components != null)
                {
                    this.components.Dispose();
                }
                this.BackgroundForm.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// 设计器支持所需的方法 - 不要修改
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            //
            // FormWithTriangleBackground
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            this.ClientSize = new System.Drawing.Size(288, 266);
            this.ControlBox = false;
            this.EdgeThickness = new System.Windows.Forms.Padding(0);
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.Margin = new System.Windows.Forms.Padding(6);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormWithTriangleBackground";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.ResumeLayout(false);
        }
    }
}
