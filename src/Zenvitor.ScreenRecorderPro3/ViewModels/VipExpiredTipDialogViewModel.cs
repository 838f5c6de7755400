/*
 * Backs the dialog shown when VIP has expired. The renew command closes the dialog and then opens
 * the payment window with MainWindow as the purchase source. The login command closes it and then
 * opens the login window.
 */
using System.Windows;
using System.Windows.Input;
using Zenvitor.Utils.WinAPI;
using GalaSoft.MvvmLight.Command;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class VipExpiredTipDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// Starts true, so the bound trial element is shown unless the caller sets ShowTrial to
        /// false. Set notifies bindings of the change.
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

        public ICommand RenewIVPCommand { get; private set; }

        public ICommand LoginCommand { get; private set; }

        public VipExpiredTipDialogViewModel()
        {
            RenewIVPCommand = new RelayCommand(() =>
            {
                // If CancelCommand is null, nothing is closed but the payment window still opens.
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
