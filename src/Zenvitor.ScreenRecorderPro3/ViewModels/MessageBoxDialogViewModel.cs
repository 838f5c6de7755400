/*
 * Shows an application-styled message box through the dialog service and turns its bool result
 * into a MessageBoxResult. MessageBoxDialogViewModel carries what the view binds to: icon, text,
 * caption, button set, an optional check box and optional custom button captions, with the
 * captions falling back to localized Yes/No or OK/Cancel text. MessageBoxDialogHelper offers many
 * Show overloads that fill in default arguments and forward to one of two full forms. Each full
 * form builds a fresh view model, sets its properties before showing the dialog and maps the
 * result according to the button set. Only the check-box path writes the check-box state back to
 * the caller, through a ref parameter.
 */
using System.Windows;
using Zenvitor.ScreenRecorderPro3.Localization;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class MessageBoxDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// Asterisk is the starting icon, the same icon the helper overloads pass when the caller
        /// gives none.
        /// </summary>
        private MessageBoxImage icon = MessageBoxImage.Asterisk;
        public MessageBoxImage MessageIcon
        {
            get
            {
                return this.icon;
            }
            set
            {
                this.Set("MessageIcon", ref icon, value);
            }
        }

        private string text = "";
        public string MessageText
        {
            get
            {
                return this.text;
            }
            set
            {
                this.Set("MessageText", ref text, value);
            }
        }

        private string caption = "";
        public string CaptionText
        {
            get
            {
                return this.caption;
            }
            set
            {
                this.Set("CaptionText", ref caption, value);
            }
        }

        private MessageBoxButton button;
        public MessageBoxButton MessageButton
        {
            get
            {
                return this.button;
            }
            set
            {
                this.Set("MessageButton", ref button, value);
            }
        }

        /// <summary>
        /// Replaces the computed cancel caption when it is neither null nor empty; an empty string
        /// counts as not set, so the helpers pass "" to keep the default caption.
        /// </summary>
        public string CancelButtonTextCustom { get; set; }

        /// <summary>
        /// Computed from CancelButtonTextCustom and MessageButton; changing MessageButton raises no
        /// notification for this property, so the helpers set everything before the dialog is
        /// shown. Example: YesNo with no custom text gives the localized "No", and OKCancel gives
        /// "Cancel".
        /// </summary>
        public string CancelButtonText
        {
            get
            {
                if (!string.IsNullOrEmpty(this.CancelButtonTextCustom))
                {
                    return CancelButtonTextCustom;
                }

                if (this.MessageButton == MessageBoxButton.YesNo || this.MessageButton == MessageBoxButton.YesNoCancel)
                {
                    return Localization.Localization.Instance["No"];
                }
                return Localization.Localization.Instance["Cancel"];
            }
        }

        /// <summary>
        /// Only the OK set hides the second button; OKCancel, YesNo and YesNoCancel all show it.
        /// </summary>
        public Visibility CancelButtonVisibility
        {
            get
            {
                return this.MessageButton == MessageBoxButton.OK ? Visibility.Collapsed : Visibility.Visible;
            }
        }

        public string OKButtonTextCustom { get; set; }

        /// <summary>
        /// Uses the same fallback as CancelButtonText: custom text first, then the localized "Yes"
        /// for YesNo and YesNoCancel, otherwise "OK".
        /// </summary>
        public string OKButtonText
        {
            get
            {
                if (!string.IsNullOrEmpty(this.OKButtonTextCustom))
                {
                    return OKButtonTextCustom;
                }

                if (this.MessageButton == MessageBoxButton.YesNo || this.MessageButton == MessageBoxButton.YesNoCancel)
                {
                    return Localization.Localization.Instance["Yes"];
                }
                return Localization.Localization.Instance["OK"];
            }
        }

        /// <summary>
        /// The check box is hidden unless a helper turns it on.
        /// </summary>
        private bool _checkBoxVisible = false;

        public bool CheckBoxVisible
        {
            get { return _checkBoxVisible; }
            set
            {
                this.Set("CheckBoxVisible", ref _checkBoxVisible, value);
            }
        }

        private bool _checkBoxChecked = false;

        public bool CheckBoxChecked
        {
            get { return _checkBoxChecked; }
            set
            {
                this.Set("CheckBoxChecked", ref _checkBoxChecked, value);
            }
        }

        private string _checkBoxText = "";
        public string CheckBoxText
        {
            get
            {
                return this._checkBoxText;
            }
            set
            {
                this.Set("CheckBoxText", ref _checkBoxText, value);
            }
        }

        public MessageBoxDialogViewModel()
        {
        }
    }

    /// <summary>
    /// Overloads that take no owner pass null, and the six-argument form then substitutes the main
    /// view model; the eleven-argument form passes the owner on as given. Omitted arguments default
    /// to the OK button, the Asterisk icon and Cancel as the result for a null dialog result.
    /// </summary>
    public static class MessageBoxDialogHelper
    {
        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(string messageBoxText)
        {
            return MessageBoxDialogHelper.Show(null, messageBoxText, "", MessageBoxButton.OK, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(string messageBoxText, string caption)
        {
            return MessageBoxDialogHelper.Show(null, messageBoxText, caption, MessageBoxButton.OK, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText)
        {
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, "", MessageBoxButton.OK, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button)
        {
            return MessageBoxDialogHelper.Show(null, messageBoxText, caption, button, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption)
        {
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, MessageBoxButton.OK, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            return MessageBoxDialogHelper.Show(null, messageBoxText, caption, button, icon, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, MessageBoxButton button)
        {
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, button, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, string okButtonText, MessageBoxImage icon)
        {
            // The check box stays hidden here, so this local flag only fills the ref parameter and
            // its final value is discarded.
            bool checkBoxResult = false;
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, okButtonText, MessageBoxButton.OK, icon, MessageBoxResult.Cancel, false, ref checkBoxResult, "");
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, string okButtonText, string cancelButtonText, MessageBoxImage icon)
        {
            bool checkBoxResult = false;
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, okButtonText, cancelButtonText, MessageBoxButton.OKCancel, icon, MessageBoxResult.Cancel, false, ref checkBoxResult, "");
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, string okButtonText, MessageBoxImage icon, ref bool checkBoxResult, string checkBoxText = "")
        {
            // The check box is shown only when a label is given, but the caller's flag is passed
            // in and written back after a non-null result either way.
            bool showCheckBox = !string.IsNullOrEmpty(checkBoxText);
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, okButtonText, "", MessageBoxButton.OK, icon, MessageBoxResult.Cancel, showCheckBox, ref checkBoxResult, checkBoxText);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, string okButtonText, string canelButtonText, MessageBoxImage icon, ref bool checkBoxResult, string checkBoxText)
        {
            // Same as the overload above, but with the OKCancel button set and a custom second
            // caption; an empty canelButtonText leaves the localized "Cancel".
            bool showCheckBox = !string.IsNullOrEmpty(checkBoxText);
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, okButtonText, canelButtonText, MessageBoxButton.OKCancel, icon, MessageBoxResult.Cancel, showCheckBox, ref checkBoxResult, checkBoxText);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult)
        {
            return MessageBoxDialogHelper.Show(null, messageBoxText, caption, button, icon, defaultResult);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, button, icon, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon, ref bool checkBoxResult, string checkBoxText)
        {
            // This form always shows the check box, even with an empty label, and passes an empty
            // OK caption so that the localized default is used.
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, "", button, icon, MessageBoxResult.Cancel, true, ref checkBoxResult, checkBoxText);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult)
        {
            // Builds a fresh view model on each call; no custom captions or check box are set
            // here, so both captions come from the localized defaults.
            MessageBoxDialogViewModel dlgViewModel = new MessageBoxDialogViewModel();
            dlgViewModel.MessageIcon = icon;
            dlgViewModel.MessageText = messageBoxText;
            dlgViewModel.MessageButton = button;
            dlgViewModel.CaptionText = caption;

            // A null owner is replaced by the main view model before the dialog is shown.
            bool? result = ViewModelLocator.DefaultDialogService.ShowDialog<Zenvitor.ScreenRecorderPro3.Views.MessageBoxDialog>(ownerViewModel ?? ViewModelLocator.Instance.Main, dlgViewModel);

            if (result != null)
            {
                // As in the eleven-argument form, OK and OKCancel map to OK or Cancel. YesNoCancel
                // never yields Cancel, because a bool result has no third state.
                if (dlgViewModel.MessageButton == MessageBoxButton.OK || dlgViewModel.MessageButton == MessageBoxButton.OKCancel)
                {
                    if (result.Value)
                    {
                        return MessageBoxResult.OK;
                    }
                    else
                    {
                        return MessageBoxResult.Cancel;
                    }
                }
                else if (dlgViewModel.MessageButton == MessageBoxButton.YesNo || dlgViewModel.MessageButton == MessageBoxButton.YesNoCancel)
                {
                    if (result.Value)
                    {
                        return MessageBoxResult.Yes;
                    }
                    else
                    {
                        return MessageBoxResult.No;
                    }
                }
                else
                {
                    // Reached only for a button value outside the four MessageBoxButton members,
                    // for example an integer cast to the enum.
                    return MessageBoxResult.Cancel;
                }
            }
            else
            {
                // A null dialog result gives the caller's defaultResult, which is Cancel in every
                // overload that does not take one.
                return defaultResult;
            }
        }

        /// <summary>
        /// Adds an empty cancel caption so the second button keeps its computed text, then
        /// forwards.
        /// </summary>
        [System.Security.SecurityCritical]
        static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, string okButtonText, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult, bool showCheckBox, ref bool checkBoxResult, string checkBoxText)
        {
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, okButtonText, "", button, icon, defaultResult, showCheckBox, ref checkBoxResult, checkBoxText);
        }

        [System.Security.SecurityCritical]
        static MessageBoxResult Show(System.ComponentModel.INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, string okButtonText, string cancelButtonText, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult, bool showCheckBox, ref bool checkBoxResult, string checkBoxText)
        {
            // Every input, including the check-box state that comes in through the ref parameter,
            // is copied into the view model before the dialog is shown, so the view starts with
            // the caller's checked value.
            MessageBoxDialogViewModel dlgViewModel = new MessageBoxDialogViewModel();
            dlgViewModel.MessageIcon = icon;
            dlgViewModel.MessageText = messageBoxText;
            dlgViewModel.MessageButton = button;
            dlgViewModel.CaptionText = caption;
            dlgViewModel.CheckBoxVisible = showCheckBox;
            dlgViewModel.CheckBoxChecked = checkBoxResult;
            dlgViewModel.CheckBoxText = checkBoxText;
            dlgViewModel.OKButtonTextCustom = okButtonText;
            dlgViewModel.CancelButtonTextCustom = cancelButtonText;

            // Unlike the six-argument form, this passes the owner on unchanged, including null.
            bool?result = ViewModelLocator.DefaultDialogService.ShowDialog<Zenvitor.ScreenRecorderPro3.Views.MessageBoxDialog>(ownerViewModel, dlgViewModel);

            if (result != null)
            {
                // The check-box state reaches the caller only on a non-null result; on null the
                // ref value stays as it was passed in.
                checkBoxResult = dlgViewModel.CheckBoxChecked;

                // Example: the YesNo set with a false result gives No, and the OKCancel set with a
                // true result gives OK.
                if (dlgViewModel.MessageButton == MessageBoxButton.OK || dlgViewModel.MessageButton == MessageBoxButton.OKCancel)
                {
                    if (result.Value)
                    {
                        return MessageBoxResult.OK;
                    }
                    else
                    {
                        return MessageBoxResult.Cancel;
                    }
                }
                else if (dlgViewModel.MessageButton == MessageBoxButton.YesNo || dlgViewModel.MessageButton == MessageBoxButton.YesNoCancel)
                {
                    if (result.Value)
                    {
                        return MessageBoxResult.Yes;
                    }
                    else
                    {
                        return MessageBoxResult.No;
                    }
                }
                else
                {
                    return MessageBoxResult.Cancel;
                }
            }
            else
            {
                return defaultResult;
            }
        }
    }
}
