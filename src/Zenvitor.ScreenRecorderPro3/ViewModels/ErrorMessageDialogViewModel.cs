/*
 * Shows an error message with an icon and offers two links. Each link records a click statistic,
 * opens a page, and then closes the dialog through the inherited CloseCommand.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class ErrorMessageDialogViewModel : DialogViewModel
    {
        public MessageBoxImage MessageIcon
        {
            get
            {
                return icon;
            }
            set
            {
                Set(ref icon, value);
            }
        }

        public string MessageText
        {
            get
            {
                return text;
            }
            set
            {
                Set(ref text, value);
            }
        }

        public ICommand ServiceCommand { get; private set; }
        public ICommand HelpCommand { get; private set; }

        /// <summary>
        /// Defaults shown until the caller sets MessageIcon and MessageText.
        /// </summary>
        private MessageBoxImage icon = MessageBoxImage.Question;
        private string text = "";

        public ErrorMessageDialogViewModel()
        {
            ServiceCommand = new RelayCommand(() =>
            {
                ServiceCommandImp();
            });

            HelpCommand = new RelayCommand(() =>
            {
                HelpCommandImp();
            });
        }

        #region Response
        /// <summary>
        /// The click is counted before the page opens. Executing CloseCommand with null also sets
        /// the inherited param to null and, without a bound window, sets DialogResult to false.
        /// </summary>
        private void ServiceCommandImp()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_service_at_error", 1);
            CommUtilities.Native.Utils.OpenPurcheUrl(Urls.OnlineService);
            CloseCommand.Execute(null);
        }

        private void HelpCommandImp()
        {
            // Same sequence as ServiceCommandImp, with its own statistic key and the error help
            // page.
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_help_at_error", 1);
            CommUtilities.Native.Utils.OpenPurcheUrl(Urls.ErrorHelpPage);
            CloseCommand.Execute(null);
        }
        #endregion
    }
}
