/*
 * Backs the dialog shown when a feature is limited for users without VIP. It offers commands to
 * get VIP, to evaluate and to log in. Each command closes the dialog through the base
 * CancelCommand. Getting VIP and logging in first set UIRecOptions.IsCanRecord to false, and
 * getting VIP then opens the payment window with MainWindow as the purchase source. The visibility
 * flags are set once in the constructor and are not refreshed later.
 */
using System.Windows;
using System.Windows.Input;
using Zenvitor.Utils.WinAPI;
using GalaSoft.MvvmLight.Command;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class NotVipFunctionLimitDialogViewModel : DialogViewModel
    {
        private bool isEvaluateVisib;

        private bool isLoginVisib;

        public string ProductNameStr
        {
            get { return App.Name; }
        }

        public ICommand GetVIPNowCommand { get; private set; }
        public ICommand EvaluateCommand { get; private set; }
        public ICommand LoginCommand { get; private set; }

        public bool IsEvaluateVisib
        {
            get { return isEvaluateVisib; }
            set { Set(ref isEvaluateVisib, value); }
        }

        public bool IsLoginVisib
        {
            get { return isLoginVisib; }
            set { Set(ref isLoginVisib, value); }
        }

        /// <summary>
        /// The login button's visibility is taken from Account.IsLogged only here. If the login
        /// state changes while the dialog is open, IsLoginVisib stays as it was.
        /// </summary>
        public NotVipFunctionLimitDialogViewModel(bool isEvaluateShow = false)
        {
            IsLoginVisib = !Account.IsLogged; //如果账户未登录，则可登录；如果已登录，则不显示
            IsEvaluateVisib = isEvaluateShow;
            GetVIPNowCommand = new RelayCommand(() =>
                {
                    GetVIPCommandImpl();
                });

            EvaluateCommand = new RelayCommand(() =>
                {
                    EvaluateCommandImpl();
                });

            LoginCommand = new RelayCommand(() =>
                {
                    LoginCommandCommandImpl();
                });
        }

        public void GetVIPCommandImpl()
        {
            UIRecOptions.IsCanRecord = false;
            // If CancelCommand is null the dialog stays open, but the payment window is still
            // shown.
            CancelCommand?.Execute(null);
            Account.DisplayPay(PurchaseSource.MainWindow);
        }

        public void EvaluateCommandImpl()
        {
            CancelCommand?.Execute(null);
        }

        public void LoginCommandCommandImpl()
        {
            // Unlike GetVIPCommandImpl, this does not open any window itself; it only blocks
            // recording and closes the dialog.
            UIRecOptions.IsCanRecord = false;
            CancelCommand?.Execute(null);
        }

        protected override void OnAfterClose()
        {
            base.OnAfterClose();
        }
    }
}
