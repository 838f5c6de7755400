/*
 * Shows a dialog with its own drawn title bar where the user picks an automatic output size limit
 * or a custom size in megabytes. The designer binds the custom radio's Checked and the spinner's
 * Value, MinValue and MaxValue to this form's Custom, CustomSize, CustomSizeMin and CustomSizeMax
 * through a binding source whose data source is the form itself. Callers set the range, show the
 * dialog, then read Custom and CustomSize, which OnFormClosed writes last. The title-bar buttons
 * minimize the top owner, toggle maximize, or close with Cancel.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Globalization;
using System.ComponentModel;
using System.Runtime.InteropServices;

using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.IconPack;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Controls = Zenvitor.Utils.VideoConverter.Controls;
using Zenvitor.Utils.VideoConverter.Resources.Images;
using System.Reactive.Linq;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    public partial class FormConvertSizeLimit : FormBase
    {
        private bool _custom;
        private double _customSize;
        private double _customSizeMax;
        private double _customSizeMin;

        [DefaultValue(false)]
        [Bindable(true, BindingDirection.TwoWay)]
        public bool Custom
        {
            get { return _custom; }
            set { this.SetProperty(ref _custom, value, () => Custom); }
        }

        [Bindable(true, BindingDirection.TwoWay)]
        [DefaultValue(0)]
        public double CustomSize
        {
            get { return _customSize; }
            set { this.SetProperty(ref _customSize, value, () => CustomSize); }
        }

        [DefaultValue(0)]
        [Bindable(true, BindingDirection.TwoWay)]
        public double CustomSizeMin
        {
            get { return _customSizeMin; }
            set
            {
                // SetProperty returns whether the value changed, so the label is rebuilt only on a
                // real change. The setter touches lblCustomSize, so it may only run after
                // InitializeComponent. Until either bound changes, the label keeps its designer
                // text. The "0" format rounds: min 1 and max 2047.6 show "MB (1~2048 MB)".
                if (this.SetProperty(ref _customSizeMin, value, () => CustomSizeMin))
                {
                    lblCustomSize.Text = string.Format(CultureInfo.InvariantCulture, "MB ({0:0}~{1:0} MB)", CustomSizeMin, CustomSizeMax);
                }
            }
        }

        [DefaultValue(0)]
        [Bindable(true, BindingDirection.TwoWay)]
        public double CustomSizeMax
        {
            get { return _customSizeMax; }
            set
            {
                if (this.SetProperty(ref _customSizeMax, value, () => CustomSizeMax))
                {
                    lblCustomSize.Text = string.Format(CultureInfo.InvariantCulture, "MB ({0:0}~{1:0} MB)", CustomSizeMin, CustomSizeMax);
                }
            }
        }

        /// <summary>
        /// InitializeComponent must come first: it creates the controls that the handlers and the
        /// range setters use.
        /// </summary>
        public FormConvertSizeLimit()
        {
            InitializeComponent();
            BindingControlData();
        }

        protected override void LoadImages()
        {
            // The icon is taken from the entry assembly at 16x16 scaled for the current DPI, so it
            // matches the 64-pixel title-bar cell.
            picIcon.Image = new Icon(IconHelper.EntryAssemblyIcon, DpiEx.GetScaledSize(16, 16)).ToBitmap();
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

            rdbtnAuto.NormalImage = Images.ConvertButtonRadioNormal;
            rdbtnAuto.HoverImage = Images.ConvertButtonRadioHover;
            // The radio buttons set only the normal, hover and checked images; no pressed or
            // disabled images are assigned here.
            rdbtnAuto.NormalImageChecked = Images.ConvertButtonRadioDown;

            rdbtnCustom.NormalImage = Images.ConvertButtonRadioNormal;
            rdbtnCustom.HoverImage = Images.ConvertButtonRadioHover;
            rdbtnCustom.NormalImageChecked = Images.ConvertButtonRadioDown;
        }

        protected override void LoadText()
        {
            Text = Zenvitor.VideoConverter.Resources.Languages.Get("output_size_limit", false);
            btnOK.Text = Zenvitor.VideoConverter.Resources.Languages.Get("ok", false);
            btnCancel.Text = Zenvitor.VideoConverter.Resources.Languages.Get("cancel", false);
            rdbtnAuto.Text = Zenvitor.VideoConverter.Resources.Languages.Get("auto", false);
            // A colon is appended because the spinner and range label sit right after this radio.
            rdbtnCustom.Text = Zenvitor.VideoConverter.Resources.Languages.Get("custom", false) + ":";
        }

        private void BindingControlData()
        {
            WindowStateChanged += (sender, args) =>
            {
                // Minimized is skipped so the maximize toggle keeps showing whether the window was
                // maximized or normal before it was minimized.
                if (args.NewData != FormWindowState.Minimized)
                {
                    chkMax.SetChecked(args.NewData == FormWindowState.Maximized, false);
                }
            };
        }

        protected override void OnLoad(EventArgs e)
        {
            // This scales a 400x168 size for the current DPI and replaces the designer's client
            // size.
            Size = DpiEx.GetScaledSize(400, 168);
            if (!NoMouseEvent)
            {
                SetMouseHandler(this, null, null);
            }
            base.OnLoad(e);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // This runs on every close path, OK, Cancel or the title-bar close, so callers must
            // check DialogResult. The spinner value is clamped into range: with min 1 and max
            // 2048, a value of 5000 is stored as 2048.
            Custom = rdbtnCustom.Checked;
            CustomSize = MathExt.Clamp(udCustomSize.Value, CustomSizeMin, CustomSizeMax);
            base.OnFormClosed(e);
        }

        private void picIcon_Click(object sender, EventArgs e)
        {
            var control = sender as Control;
            if (control != null)
            {
                // The computed screen point is packed by MakeInt into the message's last argument,
                // so the menu opens at the icon's bottom edge.
                var pt = control.PointToScreen(new Point(control.Left, control.Bottom));
                NativeMethods.SendMessage(new HandleRef(this, Handle), NativeMethods.WindowMessages.WM_GETSYSMENU, 0, MathExt.MakeInt(pt.X, pt.Y));
            }
        }

        private void btnMin_Click(object sender, EventArgs e)
        {
            Form owner = Owner;
            // This walks up the owner chain so the topmost owner window is minimized. A dialog
            // with no owner minimizes itself.
            while (owner != null && owner.Owner != null)
            {
                owner = owner.Owner;
            }
            if (owner != null)
            {
                owner.WindowState = FormWindowState.Minimized;
            }
            else
            {
                WindowState = FormWindowState.Minimized;
            }
        }

        private void chkMax_CheckedChanged(object sender, EventArgs e)
        {
            // The cast assumes the sender is an ImageCheckBox. This handler is wired only to
            // chkMax.
            WindowState = ((Controls.Common.ImageCheckBox)sender).Checked ? FormWindowState.Maximized : FormWindowState.Normal;
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            // btnClose is also the form's CancelButton, so pressing Escape comes through here.
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void rdbtnCustom_CheckedChanged(object sender, EventArgs e)
        {
            var radio = sender as Controls.Common.ImageRadioButton;
            if (radio != null)
            {
                // The custom size panel starts disabled and rdbtnAuto starts checked. This handler
                // is wired only to rdbtnCustom, so the panel is enabled exactly while that radio
                // is checked.
                pnlHostCustomSize.Enabled = radio.Checked;
            }
        }

        protected override void Dispose(bool disposing)
        {
            // The components container holds the binding source created in InitializeComponent.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
