/*
 * Backs the dialog for users who have not bought VIP, built the same way as the expired-VIP
 * dialog. GetVIPCommand closes the dialog through CancelCommand and then opens the payment window
 * with MainWindow as the purchase source. LoginCommand closes it and then opens the login window.
 */
using System.Windows;
using System.Windows.Input;
using Zenvitor.Utils.WinAPI;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class VipUnboughtTipDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// Defaults to true; the caller must set ShowTrial to false to hide the trial element, and
        /// Set notifies bindings of the change.
        /// </summary>
        private bool showTrial = true;
        public string ProductNameStr
        {
            get { return App.Name; }
        }

        public bool ShowTrial
        {
            get { return showTrial; }
            set { Set(ref showTrial, value); }
        }

        public ICommand GetVIPCommand { get; private set; }

        public ICommand LoginCommand { get; private set; }

        public VipUnboughtTipDialogViewModel()
        {
            GetVIPCommand = new RelayCommand(() =>
            {
                CancelCommand?.Execute(null);
                Account.DisplayPay(PurchaseSource.MainWindow);
            });
            LoginCommand = new RelayCommand(() =>
            {
                CancelCommand?.Execute(null);
                Account.DisplayLogin();
            });
        }

    }
}
