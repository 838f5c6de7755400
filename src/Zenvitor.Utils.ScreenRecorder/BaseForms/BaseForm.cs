/*
 * Windows Forms base form that can refuse closes started by the user while still letting code
 * close it. Setting DisableUserClose stores the flag, mirrors its inverse into canUserClose and
 * raises EnableSafeCloseChanged. OnFormClosing cancels user closes while both say so, and DoClose
 * lifts canUserClose before calling Close.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenRecorder.BaseForms
{
    public class BaseForm : Form
    {
        private bool canUserClose = true;

        private bool _disableUserClose;
        public bool DisableUserClose
        {
            get { return _disableUserClose; }
            set
            {
                if (_disableUserClose != value)
                {
                    _disableUserClose = value;
                    canUserClose = !value;
                    EnableSafeCloseChanged(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Starts with an empty handler so the setter can raise it without a null check.
        /// </summary>
        public event EventHandler EnableSafeCloseChanged = delegate { };

        public BaseForm()
        {
            InitializeComponent();
        }

        public void DoClose()
        {
            canUserClose = true;
            Close();
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            base.OnFormClosing(e);
            // Only UserClosing is blocked; closes for shutdown, owner closing or Application.Exit
            // go through.
            if (DisableUserClose && e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = !canUserClose;
            }
        }

        private IContainer components = null;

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
            this.SuspendLayout();
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(284, 262);
            this.Name = "BaseForm";
            this.Text = "";
            this.ResumeLayout(false);
        }
    }
}
