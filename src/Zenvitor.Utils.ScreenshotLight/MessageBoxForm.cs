using System;
using System.Drawing;
using System.Windows.Forms;

using Zenvitor.CommUtilities.Native;
using Zenvitor.Utils.ScreenshotLight.Controls;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight
{
    ///<summary>
    /// A light version of MessageBox.
    ///</summary>
    ///<remarks>
    /// MessageBoxForm is a light version of MessageBox. It is used to replace the default MessageBox to meet special
    /// design requirements. Different from the default class, it is a form. So we can draw anything we want with this
    /// class. 
    ///</remarks>
    internal partial class MessageBoxForm : FrameForm
    {
        #region Static Functions for Imitating MessageBox

        /// <summary>
        ///     Displays a message box in front of the one specified object along with result of OK, Yes, No or Cancel.
        /// </summary>
        /// <remarks>
        ///     Return value can be <see cref="DialogResult.OK" />, <see cref="DialogResult.Yes" />, <see cref="DialogResult.No" />
        ///     or <see cref="DialogResult.Cancel" />.
        /// </remarks>
        /// <param name="owner">
        ///     A System.Windows.Forms.IWin32Window that represents the owner of the message box.
        /// </param>
        /// <param name="text">The text to display.</param>
        /// <param name="caption">The text to display in the title bar of the message box.</param>
        /// <param name="buttons">
        ///     One of the System.Windows.Forms.MessageBoxButtons values that specifies which
        ///     buttons to display in the message box.
        /// </param>
        /// <param name="icon">One of the System.Windows.Forms.MessageBoxIcon values that specifies which icon to display in the message box.</param>
        /// <returns>One of the System.Windows.Forms.DialogResult values.</returns>
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons,
                                       MessageBoxIcon icon)
        {
            // Only these three button sets are laid out by this form. Any other set falls back to
            // the system MessageBox.
            if (buttons == MessageBoxButtons.OK
                || buttons == MessageBoxButtons.OKCancel
                || buttons == MessageBoxButtons.YesNo)
            {
                var msgbox = new MessageBoxForm(text, caption, buttons, icon);
                // CenterParent needs an owner, so without one the box is centred on the screen.
                msgbox.StartPosition = (owner == null) ? FormStartPosition.CenterScreen : FormStartPosition.CenterParent;
                return (msgbox.ShowDialog(owner));
            }
            return (MessageBox.Show(owner, text, caption, buttons, icon));
        }

        /// <summary>
        ///     Displays a message box along with result of OK, Yes, No or Cancel.
        /// </summary>
        /// <remarks>
        ///     Return value can be <see cref="DialogResult.OK" />, <see cref="DialogResult.Yes" />, <see cref="DialogResult.No" />
        ///     or <see cref="DialogResult.Cancel" />.
        /// </remarks>
        /// <param name="text">The text to display.</param>
        /// <param name="caption">The text to display in the title bar of the message box.</param>
        /// <param name="buttons">
        ///     One of the System.Windows.Forms.MessageBoxButtons values that specifies which
        ///     buttons to display in the message box.
        /// </param>
        /// <param name="icon">One of the System.Windows.Forms.MessageBoxIcon values that specifies which icon to display in the message box.</param>
        /// <returns>One of the System.Windows.Forms.DialogResult values.</returns>
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            if (buttons == MessageBoxButtons.OK
                || buttons == MessageBoxButtons.OKCancel
                || buttons == MessageBoxButtons.YesNo)
            {
                MessageBoxForm msgbox = new MessageBoxForm(text, caption, buttons, icon);
                msgbox.StartPosition = FormStartPosition.CenterScreen;
                return (msgbox.ShowDialog());
            }
            return (MessageBox.Show(text, caption, buttons, icon));
        }

        /// <summary>
        ///     Displays a message box along with result of OK, Yes, No or Cancel. It can
        ///     also display an "DON'T ASK AGAIN" checkbox for user to chose.
        /// </summary>
        /// <remarks>
        ///     For return value, <para />
        ///     If not showing the checkbox, the return value may be <see cref="DialogResult.OK" />,
        ///     <see cref="DialogResult.Yes" />, <see cref="DialogResult.No" /> or
        ///     <see cref="DialogResult.Cancel" />; <para />
        ///     If checkbox showed (<paramref name="showNotShowAgain" /> is <see langword="true" />), the return value represents
        ///     the user choice. Check
        ///     <see cref="DontShowAgainResult" /> for checkbox value.
        /// </remarks>
        /// <param name="text">The text to display.</param>
        /// <param name="caption">The text to display in the title bar of the message box.</param>
        /// <param name="buttons">
        ///     One of the System.Windows.Forms.MessageBoxButtons values that specifies which
        ///     buttons to display in the message box. If it is not <see cref="MessageBoxButtons.OK" />,
        ///     <see cref="MessageBoxButtons.OKCancel" />,
        ///     <see cref="MessageBoxButtons.YesNo" />, this method will exactly same as
        ///     <see cref="MessageBox" /> class.
        /// </param>
        /// <param name="icon">
        ///     One of the System.Windows.Forms.MessageBoxIcon values that specifies which icon 
        ///     to display in the message box.
        /// </param>
        /// <param name="showNotShowAgain">
        ///     Value used to determine whether check box should be showed.
        /// </param>
        /// <param name="notShowAgainRet">
        ///     The checkbox value will be returned back in this parameter if the
        ///     user clicked either OK or Yes button. If the buttons are handled by <see cref="MessageBox" />,
        ///     <see langword="false" /> will be returned.
        /// </param>
        /// <returns>One of the System.Windows.Forms.DialogResult values.</returns>
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon,
                                       bool showNotShowAgain, ref bool notShowAgainRet)
        {
            if (buttons == MessageBoxButtons.OK
                || buttons == MessageBoxButtons.OKCancel
                || buttons == MessageBoxButtons.YesNo)
            {
                var msgbox = new MessageBoxForm(text, caption, buttons, icon);
                msgbox.ShowDontShowAgain = showNotShowAgain;
                msgbox.StartPosition = FormStartPosition.CenterScreen;
                DialogResult ret = msgbox.ShowDialog();
                // The flag is written only for OK or Yes. On Cancel, No or any other close, the
                // caller's variable keeps its previous value.
                if (ret == DialogResult.OK || ret == DialogResult.Yes)
                {
                    notShowAgainRet = msgbox.DontShowAgainResult;
                }
                return (ret);
            }

            // The system MessageBox has no checkbox, so the fallback always reports false.
            notShowAgainRet = false;
            return (MessageBox.Show(text, caption, buttons, icon));
        }

        /// <summary>
        ///     Gets or sets a value that determines whether message box should show a check box labled "Don't show again".
        /// </summary>
        public bool ShowDontShowAgain { get; set; }

        /// <summary>
        ///     Gets a value that indicates whether the "Don't show again" check box was checked when OK or Yes was clicked.
        /// </summary>
        public bool DontShowAgainResult { get; private set; }

        #endregion Static Functions for Imitating MessageBox

        #region Private Variables

        /// <summary>
        /// Overwritten in the constructor. It decides whether the two buttons return OK/Cancel or
        /// Yes/No.
        /// </summary>
        private MessageBoxButtons showingButtons = MessageBoxButtons.OKCancel;

        private Size defaultLabelSize = Size.Empty;

        /// <summary>
        /// NoClip lets the measurement include glyph parts that overhang the layout width.
        /// </summary>
        private StringFormat textStrFormat = new StringFormat(StringFormatFlags.NoClip);

        #endregion Private Variables

        #region Constructors

        private MessageBoxForm(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            InitializeComponent();

            // Set before ShowText. The label inherits the form font, and its height is measured
            // with that font.
            this.Font = Fonts.Font12;
            this.btnOk.Font = this.btnCancel.Font = Fonts.Font12;

            this.showingButtons = buttons;
            this.defaultLabelSize = this.lblMessage.Size;

            // Callers set ShowDontShowAgain after construction, which is why visibility is applied
            // in OnLoad.
            this.ShowDontShowAgain = false;
            this.DontShowAgainResult = false;

            this.Text = caption;
            ShowText(text);
            ShowButtons(buttons);
            ShowTheIcon(icon);
        }

        #endregion Constructors

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // Read here rather than in the constructor, because the static Show sets the property
            // only after the constructor returns.
            this.chkNotShowAgain.Visible = ShowDontShowAgain;
        }

        private void ShowText(string text)
        {
            this.lblMessage.Text = text;
            this.OnMessageLabelTextChanged();

            this.chkNotShowAgain.TextStr = Lang.Get("CommDontShowAgain");
            // Centres the checkbox on the OK button's row. With the designer values: 162 + 28/2 -
            // 28/2 = 162.
            this.chkNotShowAgain.Top = (btnOk.Top + btnOk.Height/2 - chkNotShowAgain.Height/2);
        }

        private void ShowButtons(MessageBoxButtons buttons)
        {
            switch (buttons)
            {
                case MessageBoxButtons.OKCancel:
                    this.btnOk.TextStr = Lang.Get("ButtonOK");
                    this.btnCancel.TextStr = Lang.Get("ButtonCancel");
                    break;

                case MessageBoxButtons.YesNo:
                    this.btnOk.TextStr = Lang.Get("ButtonYes");
                    this.btnCancel.TextStr = Lang.Get("ButtonNo");
                    break;

                case MessageBoxButtons.OK:
                default:
                    this.btnOk.TextStr = Lang.Get("ButtonOK");
                    // With a single button, OK takes the Cancel slot at the right, so the lone
                    // button sits where a second one would.
                    this.btnOk.Left = this.btnCancel.Left;
                    this.btnCancel.Visible = false;
                    break;
            }
        }

        private void ShowTheIcon(MessageBoxIcon icon)
        {
            switch (icon)
            {
                case MessageBoxIcon.Hand: // Stop, Error
                    this.picIcon.Image = ResMgr.Table.MessageBoxError;
                    break;
                case MessageBoxIcon.Question: // Question
                    this.picIcon.Image = ResMgr.Table.MessageBoxQuestion;
                    break;
                case MessageBoxIcon.Exclamation: // Warning
                    this.picIcon.Image = ResMgr.Table.MessageBoxWarn;
                    break;
                case MessageBoxIcon.Asterisk: // Info
                    this.picIcon.Image = ResMgr.Table.MessageBoxInfo;
                    break;
                // Any other icon value, including None, leaves no picture. The label keeps its
                // designer position.
                default:
                    this.picIcon.Visible = false;
                    break;
            }
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            // A checked but hidden checkbox never counts.
            this.DontShowAgainResult = (chkNotShowAgain.Visible && chkNotShowAgain.Checked);
            // Yes/No sets turn the first button into Yes. Every other set returns OK.
            if (showingButtons == MessageBoxButtons.YesNo
                || showingButtons == MessageBoxButtons.YesNoCancel)
            {
                this.DialogResult = DialogResult.Yes;
            }
            else
            {
                this.DialogResult = DialogResult.OK;
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Overrides the designer's DialogResult.Cancel with No for Yes/No sets. Escape goes
            // through this handler too, because btnCancel is the form's CancelButton.
            if (showingButtons == MessageBoxButtons.YesNo
                || showingButtons == MessageBoxButtons.YesNoCancel)
            {
                this.DialogResult = DialogResult.No;
            }
            else
            {
                this.DialogResult = DialogResult.Cancel;
            }
        }

        private void UpdateLabelPos()
        {
            // Centres the label vertically within the content panel.
            this.lblMessage.Top = this.pnlContent.Height/2 - this.lblMessage.Height/2;
        }

        private void UpdateButtonsPos()
        {
            // The centre line of the button row sits half of BOTTOM_HEIGHT above the bottom
            // padding. The checkbox and both buttons are centred on it.
            int btnTop = this.Height - this.Padding.Bottom - BOTTOM_HEIGHT/2;
            this.chkNotShowAgain.Top = btnTop - chkNotShowAgain.Height/2;
            this.btnOk.Top = btnTop - this.btnOk.Height/2;
            this.btnCancel.Top = btnTop - this.btnCancel.Height/2;
        }


        private void OnMessageLabelTextChanged()
        {
            this.SuspendLayout();
            using (Graphics g = this.lblMessage.CreateGraphics())
            {
                // Measured at the label's current width so that wrapped lines count. The label
                // only grows, never shrinking below its designer height of 64.
                Size sz = g.MeasureString(this.lblMessage.Text, this.lblMessage.Font, this.lblMessage.Width,
                                          this.textStrFormat).ToSize();
                if (sz.Height > this.lblMessage.Height)
                {
                    // One extra line of font height is added as slack below the measured text.
                    this.lblMessage.Height = sz.Height + this.lblMessage.Font.Height; // enough space to scroll
                }
            }

            // The panel grows by exactly the label's overflow, and the form grows by the same
            // delta so the bottom area keeps its height. Example: a 200 px label with 18 px
            // padding above and below gives a 236 px panel. Compared with 118 px before, the form
            // becomes 118 px taller.
            if (this.lblMessage.Height > this.pnlContent.Height - this.pnlContent.Padding.Top - this.pnlContent.Padding.Bottom)
            {
                int preHeight = this.pnlContent.Height;
                this.pnlContent.Height = this.lblMessage.Height + this.pnlContent.Padding.Top + this.pnlContent.Padding.Bottom;
                this.Height += this.pnlContent.Height - preHeight;
                UpdateLabelPos();
                UpdateButtonsPos();
                // Keeps the icon aligned with the first line of the re-centred label.
                this.picIcon.Top = this.lblMessage.Top;
            }

            this.ResumeLayout();
        }
    }
}
