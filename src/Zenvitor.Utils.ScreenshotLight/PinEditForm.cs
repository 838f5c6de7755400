using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.WinAPI;

using Zenvitor.Utils.ScreenshotLight.BaseForms;
using Zenvitor.Utils.ScreenshotLight.Controls;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight
{
    ///<summary>
    /// PinEditForm used to edit an existing pined screenshot.
    ///</summary>
    ///<remarks>
    /// This form works as a common graphical editor panel in main edit form but it is only used to edit
    /// an already existing pin screenshot form. Thus there is a finish action to quit the pin edit
    /// form.
    ///</remarks>
    internal partial class PinEditForm : BaseForm
    {
        public PinSurface Surf { get; set; }

        /// <summary>
        /// Both events start with an empty handler, so Invoke needs no null check.
        /// </summary>
        public event EventHandler OpenInEditor = delegate { };

        public event EventHandler Finished = delegate { };

        readonly QuickEditDrawTool drawToolbar = new QuickEditDrawTool();

        private PinEditForm()
        {
            InitializeComponent();
        }

        public PinEditForm(PinSurface surf)
            : this()
        {
            if (surf == null)
            {
                // A surface is required because the toolbar is bound to it immediately below.
                throw new NoNullAllowedException("Surf of pin edit form should not set to be null.");
            }
            Surf = surf;
            InitializeToolbar();
        }

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                if (!this.DesignMode)
                {
                    // The tool-window style keeps the form out of the taskbar and Alt+Tab. It is
                    // skipped in the designer.
                    cp.ExStyle |= Win32.WS_EX_TOOLWINDOW;
                }
                return (cp);
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // The form always matches the toolbar size, here and on every SizeChanged. Any
            // background left uncovered matches TransparencyKey and shows through.
            Size = drawToolbar.Size;
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Escape ends editing exactly like the toolbar's finish action. KeyPreview routes the
            // key here first.
            if (keyData == Keys.Escape)
            {
                this.Finished.Invoke(this, EventArgs.Empty);
                return (true);
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }


        private void InitializeToolbar()
        {
            Controls.Add(drawToolbar);
            drawToolbar.Surf = this.Surf;
            drawToolbar.ShowFinish = true;
            drawToolbar.Location = ClientRectangle.Location;
            drawToolbar.SizeChanged += (o, e) =>
                {
                    Size = drawToolbar.Size;
                };
            drawToolbar.Finished += (o, e) =>
                {
                    this.Finished.Invoke(this, EventArgs.Empty);
                };
        }
    }
}
