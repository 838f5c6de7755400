/*
 * Provides MessageBox.Show-style overloads that fill a new MessageBoxDialogViewModel, open
 * MessageBoxDialog through ViewModelLocator.DefaultDialogService and turn the dialog's bool?
 * result into a MessageBoxResult. The short overloads fill in an empty caption, the OK button, the
 * Asterisk icon and Cancel as the default result, then forward to one of two cores. The public
 * six-argument core replaces a null owner with the main view model. The private ten-argument core
 * also carries custom OK text and a check box, whose final state goes back to the caller through a
 * ref parameter. Both cores map a null result to the default result, and true or false to
 * OK/Cancel or Yes/No according to the button set.
 */
using Zenvitor.LightEditorPro.Views;
using GalaSoft.MvvmLight;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>
    /// WPF MessageBox-style Show overloads that open MessageBoxDialog through the dialog service
    /// and map its bool? result to a MessageBoxResult.
    /// </summary>
    public static class MessageBoxDialogHelper
    {
        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(string messageBoxText)
        {
            // With no owner, the six-argument core substitutes the main view model, and the
            // caption shows as empty.
            return MessageBoxDialogHelper.Show((INotifyPropertyChanged)null, messageBoxText, "", MessageBoxButton.OK, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(string messageBoxText, string caption)
        {
            return MessageBoxDialogHelper.Show((INotifyPropertyChanged)null, messageBoxText, caption, MessageBoxButton.OK, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(INotifyPropertyChanged ownerViewModel, string messageBoxText)
        {
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, "", MessageBoxButton.OK, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button)
        {
            return MessageBoxDialogHelper.Show((INotifyPropertyChanged)null, messageBoxText, caption, button, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption)
        {
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, MessageBoxButton.OK, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        /// <summary>
        /// Example: Show("Saved", "Info", MessageBoxButton.YesNo, MessageBoxImage.Question) returns
        /// Yes when the dialog closes with true, No with false, and Cancel when it closes with no
        /// result.
        /// </summary>
        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            return MessageBoxDialogHelper.Show((INotifyPropertyChanged)null, messageBoxText, caption, button, icon, MessageBoxResult.Cancel);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, MessageBoxButton button)
        {
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, button, MessageBoxImage.Asterisk, MessageBoxResult.Cancel);
        }

        /// <summary>
        /// The owner goes to the private core unchanged, so a null owner here is passed on as null
        /// rather than replaced by the main view model.
        /// </summary>
        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, string okButtonText, MessageBoxImage icon)
        {
            // This local exists only to satisfy the ref parameter of the private core.
            bool checkBoxResult = false;
            // Custom OK text forces the OK button and a hidden check box; the check box value is
            // discarded.
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, okButtonText, MessageBoxButton.OK, icon, MessageBoxResult.Cancel,false,ref checkBoxResult,"");
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult)
        {
            return MessageBoxDialogHelper.Show((INotifyPropertyChanged)null, messageBoxText, caption, button, icon, defaultResult);
        }

        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, button, icon, MessageBoxResult.Cancel);
        }

        /// <summary>
        /// The caller's checkBoxResult sets the check box's starting state and is overwritten with
        /// its final state only when the dialog returns a result; on a null result it keeps its
        /// incoming value.
        /// </summary>
        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon, ref bool checkBoxResult, string checkBoxText)
        {
            // Passing "" as OK text keeps the localised Yes/OK text, since OKButtonText ignores
            // empty custom text.
            return MessageBoxDialogHelper.Show(ownerViewModel, messageBoxText, caption, "",button, icon, MessageBoxResult.Cancel,true,ref checkBoxResult,checkBoxText);
            
        }


        [System.Security.SecurityCritical]
        public static MessageBoxResult Show(INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult)
        {
            // Each call builds a fresh view model, so no text, button or icon settings carry over
            // from one dialog to the next.
            MessageBoxDialogViewModel messageBoxDialogViewModel = new MessageBoxDialogViewModel();
            messageBoxDialogViewModel.MessageIcon = icon;
            messageBoxDialogViewModel.MessageText = messageBoxText;
            messageBoxDialogViewModel.MessageButton = button;
            messageBoxDialogViewModel.CaptionText = caption;
            // A null owner falls back to the main view model, so the dialog always has an owner
            // here.
            bool? nullable = ViewModelLocator.DefaultDialogService.ShowDialog<MessageBoxDialog>(ownerViewModel ?? ViewModelLocator.Instance.Main, messageBoxDialogViewModel);
            // A null dialog result (closed without choosing) returns defaultResult, which most
            // overloads set to Cancel.
            if (!nullable.HasValue)
                return defaultResult;
            // The switch reads MessageButton back from the view model, so the mapping follows
            // whatever button set the view model holds after the dialog closes.
            switch (messageBoxDialogViewModel.MessageButton)
            {
                case MessageBoxButton.OK:
                case MessageBoxButton.OKCancel:
                    // Example: OKCancel closed with true gives OK, and closed with false gives
                    // Cancel; the OK-only button set maps the same way.
                    return !nullable.Value ? MessageBoxResult.Cancel : MessageBoxResult.OK;
                case MessageBoxButton.YesNo:
                case MessageBoxButton.YesNoCancel:
                    // A false result maps to No for YesNoCancel as well, so Cancel is only reached
                    // through defaultResult.
                    return !nullable.Value ? MessageBoxResult.No : MessageBoxResult.Yes;
                // Any other MessageButton value gives Cancel whatever the dialog returned.
                default:
                    return MessageBoxResult.Cancel;
            }
        }


        /// <summary>
        /// Same mapping as the public core, plus custom OK text and check box wiring; only the two
        /// overloads above that pass okButtonText or checkBoxText reach it.
        /// </summary>
        [System.Security.SecurityCritical]
        private static MessageBoxResult Show(INotifyPropertyChanged ownerViewModel, string messageBoxText, string caption, string okButtonText , MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult, 
            bool showCheckBox, ref bool checkBoxResult, string checkBoxText)
        {
            MessageBoxDialogViewModel messageBoxDialogViewModel = new MessageBoxDialogViewModel();
            messageBoxDialogViewModel.MessageIcon = icon;
            messageBoxDialogViewModel.MessageText = messageBoxText;
            messageBoxDialogViewModel.MessageButton = button;
            messageBoxDialogViewModel.CaptionText = caption;
            messageBoxDialogViewModel.CheckBoxVisible = showCheckBox;
            // The dialog opens with the check box in the state the caller passed in.
            messageBoxDialogViewModel.CheckBoxChecked = checkBoxResult;
            messageBoxDialogViewModel.CheckBoxText = checkBoxText;
            messageBoxDialogViewModel.OKButtonTextCustom = okButtonText;
            // Unlike the public overload, the owner is passed as given, with no main view model
            // fallback.
            bool? nullable = ViewModelLocator.DefaultDialogService.ShowDialog<MessageBoxDialog>(ownerViewModel , messageBoxDialogViewModel);
            // Returning here skips the write-back below, so a dialog closed with no result leaves
            // the caller's checkBoxResult unchanged.
            if (!nullable.HasValue)
                return defaultResult;

            //checkbox返回
            checkBoxResult = messageBoxDialogViewModel.CheckBoxChecked;

            // This switch mirrors the one in the public core, so any change to the result mapping
            // has to be made in both places to keep the overloads consistent.
            switch (messageBoxDialogViewModel.MessageButton)
            {
                case MessageBoxButton.OK:
                case MessageBoxButton.OKCancel:
                    return !nullable.Value ? MessageBoxResult.Cancel : MessageBoxResult.OK;
                case MessageBoxButton.YesNo:
                case MessageBoxButton.YesNoCancel:
                    return !nullable.Value ? MessageBoxResult.No : MessageBoxResult.Yes;
                default:
                    return MessageBoxResult.Cancel;
            }
        }
    }
}
