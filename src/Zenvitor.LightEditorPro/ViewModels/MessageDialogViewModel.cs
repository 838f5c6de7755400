/*
 * Holds the bindable state of a general message dialog: title, one or two message texts, button
 * labels, and flags for each button, icon, progress display and check box. Every constructor
 * chains to the three-argument one, which fills in defaults and calls SetDialogType, and then lays
 * its own arguments over those defaults. OnOK, OnCancel and OnClose are overrides of
 * DialogViewModel, and each one hands back what its callback returns. StartAction and
 * OperateProgress are only stored here, for code outside this class to read.
 */
using MvvmDialogs;

using System;

namespace Zenvitor.LightEditorPro.ViewModels
{
    using Zenvitor.CommUtilities.Native;
    using Zenvitor.LightEditorPro.Localization;
    using Zenvitor.LightEditorPro.Models;
    using Zenvitor.LightEditorPro.Properties;
    using Zenvitor.LightEditorPro.Windows;
    using Zenvitor.Media.Editing;
    using GalaSoft.MvvmLight.Messaging;
    using log4net;
    using System.Windows;
    using Localization = Zenvitor.LightEditorPro.Localization.Localization;

    /// <summary>
    /// General message dialog; the kind (success, fail, info, progress) decides which buttons and
    /// icons show, and the callbacks decide whether a button closes it.
    /// </summary>
    class MessageDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// Stays null unless one of the two longest constructors receives a value for it.
        /// </summary>
        public OperateProgress OperateProgress { get; set; }

        /// <summary>
        /// Each callback returns false to keep the dialog open; constructors replace null with one
        /// that returns true.
        /// </summary>
        public Func<bool> OKFunc;
        /// <summary>
        /// CancelFunc is called only by OnCancel and CloseFunc only by OnClose; both follow the
        /// same true/false rule as OKFunc.
        /// </summary>
        public Func<bool> CancelFunc;
        public Func<bool> CloseFunc;

        /// <summary>
        /// Given the dialog itself, e.g. so a progress dialog can drive or close itself; defaults
        /// to doing nothing.
        /// </summary>
        public Action<DialogViewModel> StartAction;

        /// <summary>
        /// Starts empty, but the base constructor always overwrites it with pTitle, which may be
        /// null.
        /// </summary>
        private string title = "";
        public string Title
        {
            get
            {
                return title;
            }
            set
            {
                // MVVM Light's Set raises PropertyChanged only when the new value differs. The
                // name-first and ref-first argument orders used in this class are both overloads
                // of that method.
                this.Set<string>("Title", ref this.title, value);
            }
        }

        private string message = "";
        public string Message
        {
            get
            {
                return message;
            }
            set
            {
                this.Set<string>("Message", ref this.message, value);
            }
        }

        /// <summary>
        /// These two defaults hold only until the constructor runs, because SetDialogType assigns
        /// both flags for every DialogType.
        /// </summary>
        private bool showCancel = true;
        public bool ShowCancel
        {
            get
            {
                return showCancel;
            }
            set
            {
                this.Set<bool>("ShowCancel", ref this.showCancel, value);
            }
        }

        private bool showOK = true;
        public bool ShowOK
        {
            get
            {
                return showOK;
            }
            set
            {
                this.Set<bool>("ShowOK", ref this.showOK, value);
            }
        }

        /// <summary>
        /// Starts null, so the empty check in the base constructor is true the first time it runs.
        /// </summary>
        private string oKBtnName;
        public string OKBtnName
        {
            get
            {
                return oKBtnName;
            }
            set
            {
                this.Set<string>("OKBtnName", ref this.oKBtnName, value);
            }
        }

        /// <summary>
        /// Remains null until the base constructor assigns the localized Cancel label. Only the
        /// overload that takes both button names replaces that label.
        /// </summary>
        private string cancelBtnName;
        public string CancelBtnName
        {
            get
            {
                return cancelBtnName;
            }
            set
            {
                this.Set<string>("CancelBtnName", ref this.cancelBtnName, value);
            }
        }

        /// <summary>
        /// Its text matters only when ShowCheck is true, which only the pShowCheck constructor
        /// sets.
        /// </summary>
        private string checkName;
        public string CheckName
        {
            get
            {
                return this.checkName;
            }
            set
            {
                this.Set<string>("CheckName", ref this.checkName, value);
            }
        }


        /// <summary>
        /// ShowProgress and both icon flags are reset and then set again by SetDialogType.
        /// </summary>
        private bool showProgress = false;

        public bool ShowProgress
        {
            get
            {
                return this.showProgress;
            }
            set
            {
                this.Set<bool>(ref this.showProgress, value, "ShowProgress");
            }
        }

        private bool showSuccessIco = false;
        public bool ShowSuccessIco
        {
            get
            {
                return this.showSuccessIco;
            }
            set
            {
                this.Set<bool>(ref this.showSuccessIco, value, "ShowSuccessIco");
            }
        }

        private bool showFailIco = false;
        public bool ShowFailIco
        {
            get
            {
                return this.showFailIco;
            }
            set
            {
                this.Set<bool>(ref this.showFailIco, value, "ShowFailIco");
            }
        }

        private bool showCheck = false;
        public bool ShowCheck
        {
            get
            {
                return this.showCheck;
            }
            set
            {
                this.Set<bool>("ShowCheck", ref this.showCheck, value);
            }
        }

        /// <summary>
        /// SetDialogType does not touch this flag, so the user's check survives a later change of
        /// dialog type.
        /// </summary>
        private bool isChecked = false;
        public bool IsChecked
        {
            get
            {
                return this.isChecked;
            }
            set
            {
                this.Set<bool>("IsChecked", ref this.isChecked, value);
            }
        }

        /// <summary>
        /// Default width, matching the pDialogWidth default of the widest constructor.
        /// </summary>
        private double dialogWidth = 410.0;

        public double DialogWidth
        {
            get
            {
                return this.dialogWidth;
            }
            set
            {
                this.Set<double>("DialogWidth", ref this.dialogWidth, value);
            }
        }

        /// <summary>
        /// No constructor sets Message2 or ShowMessage2, so the second line appears only if a
        /// caller assigns both after construction.
        /// </summary>
        private string message2 = "";
        public string Message2
        {
            get
            {
                return message2;
            }
            set
            {
                this.Set<string>("Message2", ref this.message2, value);
            }
        }

        private bool showMessage2 = false;
        public bool ShowMessage2
        {
            get
            {
                return this.showMessage2;
            }
            set
            {
                this.Set<bool>("ShowMessage2", ref this.showMessage2, value);
            }
        }

        /// <summary>
        /// No constructor or SetDialogType changes this flag, so the main message shows unless a
        /// caller hides it.
        /// </summary>
        private bool showMessage = true;
        public bool ShowMessage
        {
            get { return this.showMessage; }
            set { this.Set(ref this.showMessage, value, "ShowMessage"); }
        }

        /// <summary>
        /// This is a public field, so assigning it raises no change notification. The buttons and
        /// icons follow the new type only after SetDialogType is called again.
        /// </summary>
        public DialogType DialogType = DialogType.None;

        /// <summary>
        /// Every other constructor chains here, so buttons and icons are already set from the
        /// dialog type before they run.
        /// </summary>
        public MessageDialogViewModel(DialogType pDialogType, string pTitle, string pMessage)
        {
            // SetDialogType never touches CancelBtnName, so every dialog type keeps this localized
            // label unless a constructor replaces it.
            this.CancelBtnName = Localization.Get("Cancel");
            this.DialogType = pDialogType;
            this.Title = pTitle;
            this.Message = pMessage;
            this.OKFunc = () => true;
            this.CancelFunc = () => true;
            this.CloseFunc = () => true;
            this.StartAction = (o) => { };
            // OKBtnName is always empty at this point, so SetDialogType always runs.
            if (string.IsNullOrEmpty(this.OKBtnName))
            {
                this.SetDialogType();
            }
        }

        public MessageDialogViewModel(DialogType pDialogType, string pTitle, string pMessage, Func<bool> pOKFunc = null)
            : this(pDialogType, pTitle, pMessage)
        {
            // The chained body runs after the base constructor, so a non-null pOKFunc replaces the
            // default there. Cancel and Close keep their defaults.
            this.OKFunc = pOKFunc ?? (() => true);
        }

        public MessageDialogViewModel(DialogType pDialogType, string pTitle, string pMessage, string oKButtonName, Func<bool> pOKFunc = null)
            : this(pDialogType, pTitle, pMessage)
        {
            // Set after the base constructor, so it replaces the OK label SetDialogType chose.
            this.OKBtnName = oKButtonName;
            this.OKFunc = pOKFunc ?? (() => true);
        }

        /// <summary>
        /// This overload takes no close callback, so CloseFunc keeps the default that returns true.
        /// </summary>
        public MessageDialogViewModel(DialogType pDialogType, string pTitle, string pMessage, string oKButtonName, string cancelButtonName, Func<bool> pOKFunc, Func<bool> pCancelFunc)
            : this(pDialogType, pTitle, pMessage)
        {
            this.OKBtnName = oKButtonName;
            this.CancelBtnName = cancelButtonName;
            this.OKFunc = pOKFunc ?? (() => true);
            this.CancelFunc = pCancelFunc ?? (() => true);
        }

        public MessageDialogViewModel(DialogType pDialogType, string pTitle, string pMessage, Func<bool> pOKFunc = null,
            Func<bool> pCancelFunc = null, Func<bool> pCloseFunc = null, OperateProgress pOperateProgress = null, Action<DialogViewModel> pStartAction = null)
            : this(pDialogType, pTitle, pMessage)
        {
            // Unlike the overloads above, this one can also replace the close callback, the start
            // action and the progress object, each independently.
            this.OKFunc = pOKFunc ?? (() => true);
            this.CancelFunc = pCancelFunc ?? (() => true);
            this.CloseFunc = pCloseFunc ?? (() => true);
            this.StartAction = pStartAction ?? ((o) => { });
            this.OperateProgress = pOperateProgress;
        }

        /// <summary>
        /// Adds a check box, shown only when pShowCheck is true; the user's choice is read back
        /// through IsChecked.
        /// </summary>
        public MessageDialogViewModel(DialogType pDialogType, string pTitle, string pMessage, bool pShowCheck, string pCheckName, Func<bool> pOKFunc = null,
            Func<bool> pCancelFunc = null, Func<bool> pCloseFunc = null, OperateProgress pOperateProgress = null, Action<DialogViewModel> pStartAction = null, double pDialogWidth = 410.0)
            : this(pDialogType, pTitle, pMessage)
        {
            // Only this overload can change the width; every other overload keeps the 410 default.
            this.DialogWidth = pDialogWidth;
            // When pShowCheck is false, CheckName is still stored but the check box stays hidden.
            this.ShowCheck = pShowCheck;
            this.CheckName = pCheckName;
            this.OKFunc = pOKFunc ?? (() => true);
            this.CancelFunc = pCancelFunc ?? (() => true);
            this.CloseFunc = pCloseFunc ?? (() => true);
            this.StartAction = pStartAction ?? ((o) => { });
            this.OperateProgress = pOperateProgress;
        }

        /// <summary>
        /// The null check still matters because OKFunc is a public field that callers can set to
        /// null later.
        /// </summary>
        protected override bool OnOK()
        {
            // With a null callback the result is true, the same as with the default callback.
            bool result = true;
            if (this.OKFunc != null)
            {
                result = this.OKFunc();
            }

            return result;
        }

        /// <summary>
        /// Works like OnOK, but with CancelFunc.
        /// </summary>
        protected override bool OnCancel()
        {
            bool result = true;
            if (this.CancelFunc != null)
            {
                result = this.CancelFunc();
            }

            return result;
        }

        /// <summary>
        /// Works like OnOK, but with CloseFunc.
        /// </summary>
        protected override bool OnClose()
        {
            bool result = true;
            if (this.CloseFunc != null)
            {
                result = this.CloseFunc();
            }

            return result;
        }

        /// <summary>
        /// Resets every flag before the switch, so calling it again after changing DialogType
        /// leaves nothing over from the previous type.
        /// </summary>
        public void SetDialogType()
        {
            this.ShowOK = true;
            this.ShowCancel = true;
            this.ShowProgress = false;
            this.ShowSuccessIco = false;
            this.ShowFailIco = false;
            // Every type starts with the plain localized OK label. Only Success changes it, while
            // Cancel and Info set the same label again.
            this.OKBtnName = Localization.Get("OK");
            // For example, Fail leaves OK shown, hides Cancel and shows the fail icon. Success
            // shows both buttons and the success icon, with OK relabelled CheckFile. None falls to
            // default and shows OK and Cancel with no icon.
            switch (this.DialogType)
            {
                case DialogType.Success:
                    this.ShowSuccessIco = true;
                    
                    // On success the OK button is labelled for opening the result file instead of
                    // plain OK.
                    this.OKBtnName = Localization.Get("CheckFile");
                    break;
                case DialogType.Fail:
                    this.ShowFailIco = true;
                    // A failed operation offers only the OK button.
                    this.ShowCancel = false;
                    break;
                case DialogType.Cancel:
                    this.OKBtnName = Localization.Get("OK");
                    break;
                case DialogType.Info:
                    this.OKBtnName = Localization.Get("OK");
                    // Info gives the same single OK button as Fail, but with neither icon.
                    this.ShowCancel = false;
                    break;
                case DialogType.Progress:
                    // A progress dialog has no OK; it closes through Cancel, Close or its own
                    // code.
                    this.ShowOK = false;
                    this.ShowProgress = true;
                    break;
                default:
                    break;
            }
        }

    }
}
