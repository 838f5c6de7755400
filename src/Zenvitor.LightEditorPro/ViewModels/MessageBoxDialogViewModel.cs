/*
 * Holds the state a message box dialog binds to: the icon, message and caption text, the button
 * set and an optional check box. The button labels and the second button's visibility are computed
 * on every read from MessageButton. The labels come from the localized strings in
 * Localization.Localization.Instance, and OKButtonTextCustom replaces the first label whenever it
 * is non-empty.
 */
using Zenvitor.LightEditorPro.Localization;
using GalaSoft.MvvmLight;
using System;
using System.Windows;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class MessageBoxDialogViewModel:DialogViewModel
    {

        /// <summary>
        /// Defaults to Asterisk, which MessageBoxIconConverter turns into the info icon.
        /// </summary>
        private MessageBoxImage icon = MessageBoxImage.Asterisk;

        public MessageBoxImage MessageIcon
        {
            get { return icon; }
            set
            {
                // This Set overload takes the property name from the caller and raises
                // PropertyChanged only when the value changes.
                Set(ref icon, value);

            }
        }
        private string text = "";

        public string MessageText
        {
            get { return text; }
            set
            {
                Set(ref text, value);
            }
        }

        private string caption = "";

        public string CaptionText
        {
            get { return caption; }
            set
            {
                Set(ref caption, value);
            }
        }


        private MessageBoxButton button = MessageBoxButton.OK;

        public MessageBoxButton MessageButton
        {
            get
            {
                return button;
            }
            set
            {
                Set(ref button, value);
            }
        }

        /// <summary>
        /// YesNo and YesNoCancel label the second button "No", while OK and OKCancel label it
        /// "Cancel".
        /// </summary>
        public string CancelButtonText
        {
            get
            {
                if (MessageButton == MessageBoxButton.YesNo || MessageButton == MessageBoxButton.YesNoCancel)
                {
                    return Localization.Localization.Instance["No"];
                }
                return Localization.Localization.Instance["Cancel"];
            }
        }

        /// <summary>
        /// Only the OK button set hides the second button, and YesNo, OKCancel and YesNoCancel all
        /// show it.
        /// </summary>
        public Visibility CancelButtonVisibility
        {
            get
            {
                if (this.MessageButton == MessageBoxButton.OK)
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        /// <summary>
        /// Plain auto-property with no change notification, and OKButtonText reads it on every
        /// access.
        /// </summary>
        public String OKButtonTextCustom { get; set; }

        public string OKButtonText
        {
            get
            {
                // A custom label wins over the button set, while null or empty falls through. For
                // example, YesNo with no custom text gives "Yes".
                if (!String.IsNullOrEmpty(OKButtonTextCustom)) {
                    return OKButtonTextCustom;
                }
                else if (MessageButton == MessageBoxButton.YesNo || MessageButton == MessageBoxButton.YesNoCancel)
                {
                    return Localization.Localization.Instance["Yes"];
                }
                return Localization.Localization.Instance["OK"];
            }
        }


        /// <summary>
        /// The check box starts hidden and unchecked, with empty text.
        /// </summary>
        private bool _checkBoxVisible = false;

        public bool CheckBoxVisible
        {
            get { return _checkBoxVisible; }
            set
            {
                Set(ref _checkBoxVisible, value);
            }
        }

        private bool _checkBoxChecked = false;
        public bool CheckBoxChecked
        {
            get { return _checkBoxChecked; }
            set
            {
                Set(ref _checkBoxChecked, value);
            }
        }

        private string _checkBoxText = "";
        public string CheckBoxText
        {
            get { return _checkBoxText; }
            set
            {
                Set(ref _checkBoxText, value);
            }
        }
    }
}
