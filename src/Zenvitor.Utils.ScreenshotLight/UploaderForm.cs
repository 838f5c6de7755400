/*
 * Shows a modal dialog that previews a saved image and collects an optional title and password
 * before handing the file to UploadingForm for upload. The static UploadImage builds the form,
 * loads the preview and blocks until the dialog closes. Both textboxes show localized placeholder
 * text while empty and unfocused, and that text is stripped again on upload. The public switch
 * hides or shows the password row, and UpdateLayout positions the label row from the localized
 * text widths.
 */
using Zenvitor.CommUtilities.Native;
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenshotLight.BaseForms;
using Zenvitor.Utils.ScreenshotLight.Controls;
using Zenvitor.Utils.ScreenshotLight.Properties;
using System.IO;

namespace Zenvitor.Utils.ScreenshotLight
{
    internal partial class UploaderForm : PopupFrameForm
    {
        /// <summary>
        /// A missing file returns silently with no dialog. The dialog centers on the caller only
        /// when the caller is visible and not minimized, and otherwise centers on the screen.
        /// </summary>
        public static void UploadImage(ShareImage.SharePlatform platform, string filePath, Form callerForm)
        {
            if (!File.Exists(filePath)) return;

            using (var uploader = new UploaderForm()
            {
                _platform = platform,
                _filePath = filePath,
                TopMost = false,
                Owner = callerForm,
                StartPosition = (callerForm != null && callerForm.Visible &&
                callerForm.WindowState != FormWindowState.Minimized) ? FormStartPosition.CenterParent : FormStartPosition.CenterScreen,
            })
            {
                uploader.picPreview.Load(filePath);
                uploader.ShowDialog();
            }
        }

        private static readonly Pen picBorderPen = new Pen(Color.FromArgb(102, 102, 102));
        private static readonly Pen textBorderPen = new Pen(Color.FromArgb(102, 102, 102));
        private static readonly Color focusTextColor = Color.White;
        private static readonly Color unfocusTextColor = Color.FromArgb(221, 221, 221);

        private ShareImage.SharePlatform _platform;
        private string _filePath = string.Empty;

        private UploaderForm()
        {
            InitializeComponent();
            RoundStyle = RoundStyle.None;
            LoadVisualStyles();
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            switchCtrl.IsOn = true;

            if (!DesignMode)
            {
                InitializeTextboxes();
                OnLanguageChanged();
            }
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            Focus();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            Rectangle imgRect = picPreview.Bounds;
            // Grows the outline two pixels past the preview on each side. For bounds (30,60)
            // 180x228 it draws at (28,58) 183x231.
            imgRect = new Rectangle(imgRect.X - 2, imgRect.Y - 2, imgRect.Width + 3, imgRect.Height + 3);
            e.Graphics.DrawRectangle(textBorderPen, imgRect);

            if (txtPassword.Visible)
            {
                Rectangle nameRect = txtPassword.Bounds;
                int height = DpiProcessor.GetScaledValue(26, ScaleXY.Y);
                // Centers a box of scaled height h on the textbox. With h = 26 and a 14-high box
                // at top 208, the backdrop starts at 202.
                nameRect = new Rectangle(nameRect.Left - 5, nameRect.Top + (nameRect.Height - height) / 2,
                    nameRect.Width + 6, height);

                using (Brush backBrush = new SolidBrush(Color.FromArgb(51, 51, 51)))
                    e.Graphics.FillRectangle(backBrush, nameRect);
                e.Graphics.DrawRectangle(textBorderPen, nameRect);
            }
        }

        private void pnlTitle_Paint(object sender, PaintEventArgs e)
        {
            Rectangle titleRect = pnlTitle.ClientRectangle;
            // DrawRectangle covers Width+1 by Height+1 pixels, so shrinking by one keeps the right
            // and bottom edges inside the panel.
            titleRect.Width -= 1;
            titleRect.Height -= 1;
            e.Graphics.DrawRectangle(textBorderPen, titleRect);
        }

        private void switchCtrl_IsOnChanged(object sender, EventArgs e)
        {
            // The password row appears only when the image is not public.
            lblPassword.Visible = txtPassword.Visible = !switchCtrl.IsOn;

            Rectangle imgRect = txtPassword.Bounds;
            int height = DpiProcessor.GetScaledValue(26, ScaleXY.Y);
            // The backdrop is painted on the form, not the textbox, so the repaint area is
            // inflated to cover it plus a margin.
            imgRect.Inflate(10, (height - txtPassword.Height) / 2 + 10);
            Invalidate(imgRect);
        }

        private void btnUpload_Click(object sender, EventArgs e)
        {
            // Placeholder text counts as empty. The password is also dropped whenever the switch
            // is on.
            var title = txtTitle.Text != Lang.Get("SaySth") ? txtTitle.Text : "";
            var password = !switchCtrl.IsOn && txtPassword.Text != Lang.Get("EnterPassword") ? txtPassword.Text : "";
            UploadingForm.Upload(_platform, _filePath, title, password);
            DoClose();
        }

        private void InitializeTextboxes()
        {
            txtTitle.Text = Lang.Get("SaySth");
            txtPassword.Text = Lang.Get("EnterPassword");

            txtTitle.ForeColor = txtPassword.ForeColor = unfocusTextColor;

            txtTitle.GotFocus += (a, b) =>
            {
                txtTitle.ForeColor = focusTextColor;
                if (txtTitle.Text == Lang.Get("SaySth"))
                    txtTitle.Text = "";
            };
            txtTitle.LostFocus += (a, b) =>
            {
                txtTitle.ForeColor = unfocusTextColor;
                if (string.IsNullOrEmpty(txtTitle.Text))
                    txtTitle.Text = Lang.Get("SaySth");
            };

            txtPassword.GotFocus += (a, b) =>
            {
                txtPassword.ForeColor = focusTextColor;
                if (txtPassword.Text == Lang.Get("EnterPassword"))
                {
                    // Real passwords are limited to 16 characters, while the longer limit restored
                    // on blur lets the localized placeholder fit.
                    txtPassword.MaxLength = 16;
                    txtPassword.Text = "";
                }
            };
            txtPassword.LostFocus += (a, b) =>
            {
                txtPassword.ForeColor = unfocusTextColor;
                if (string.IsNullOrEmpty(txtPassword.Text))
                {
                    txtPassword.MaxLength = 100;
                    txtPassword.Text = Lang.Get("EnterPassword");
                }
            };
        }

        private void LoadVisualStyles()
        {
            txtTitle.Font = txtPassword.Font = lblPassword.Font = lblPublic.Font = Fonts.Font14;
            btnHelp.SetImages(ResMgr.Table.PopupHelpNormal, ResMgr.Table.PopupHelpHover, ResMgr.Table.PopupHelpDown);
        }

        private void UpdateLayout()
        {
            SuspendLayout();

            // Labels sit four scaled pixels left of the title panel's edge. The password box takes
            // what remains of the panel width, capped at 148 scaled pixels.
            lblPublic.Left = lblPassword.Left = pnlTitle.Left - DpiProcessor.GetScaledValue(4, ScaleXY.X);
            int nameWidth = Math.Max(lblPassword.Width, lblPublic.Width + btnHelp.Width);

            int availableWidth = pnlTitle.Width - nameWidth - DpiProcessor.GetScaledValue(16, ScaleXY.X);
            txtPassword.Width = Math.Min(availableWidth, DpiProcessor.GetScaledValue(148, ScaleXY.X));

            txtPassword.Location = new Point(pnlTitle.Right - txtPassword.Width, lblPassword.Top + (lblPassword.Height - txtPassword.Height) / 2);
            btnHelp.Location = new Point(lblPublic.Right + DpiProcessor.GetScaledValue(4, ScaleXY.X),
                                         lblPublic.Top + (lblPublic.Height - btnHelp.Height) / 2);
            // The switch shares the password box's left edge and is vertically centered on the
            // help button.
            switchCtrl.Location = new Point(txtPassword.Left, btnHelp.Top + (btnHelp.Height - switchCtrl.Height) / 2);

            ResumeLayout();
        }

        private void OnLanguageChanged()
        {
            Text = Lang.Get("UploadToScreenshot");
            lblPublic.Text = Lang.Get("Public");
            lblPassword.Text = Lang.Get("UploadOptionalPassword");
            btnHelp.SetToolTip(Lang.Get("ImagePublicTip"));
            btnUpload.TextStr = Lang.Get("ButtonUpload");

            // Relayout comes after the text changes because the auto-sized labels change width
            // with the language.
            switchCtrl.UpdateText();

            UpdateLayout();
        }
    }
}
