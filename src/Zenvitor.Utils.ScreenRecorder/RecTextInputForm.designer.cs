namespace Zenvitor.Utils.ScreenRecorder
{
    partial class RecTextInputForm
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
            this.txtBox = new Zenvitor.Utils.ScreenRecorder.Controls.AutoSizeTextBox();
            this.SuspendLayout();
            // 
            // txtBox
            // 
            this.txtBox.AcceptsTab = true;
            this.txtBox.BackColor = System.Drawing.Color.White;
            this.txtBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtBox.ImeMode = System.Windows.Forms.ImeMode.On;
            this.txtBox.Location = new System.Drawing.Point(6, 6);
            this.txtBox.MaxSize = new System.Drawing.Size(1920, 1080);
            this.txtBox.MinSize = new System.Drawing.Size(112, 28);
            this.txtBox.Name = "txtBox";
            this.txtBox.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None;
            this.txtBox.Size = new System.Drawing.Size(274, 48);
            this.txtBox.TabIndex = 0;
            this.txtBox.Text = "";
            // 
            // RecTextInputForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(286, 60);
            this.Controls.Add(this.txtBox);
            this.Cursor = System.Windows.Forms.Cursors.SizeAll;
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "RecTextInputForm";
            this.Opacity = 0.66D;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "RecTextInputForm";
            this.ResumeLayout(false);

        }

        #endregion

        private Zenvitor.Utils.ScreenRecorder.Controls.AutoSizeTextBox txtBox;
    }
}
