/*
 * Backs a tip dialog for users without VIP. Its login command closes the dialog and then opens the
 * login window. ShowLogin reads Account.IsLogged on every get and raises no change notification of
 * its own.
 */
using System.Windows;
using System.Windows.Input;
using Zenvitor.Utils.WinAPI;
using GalaSoft.MvvmLight.Command;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class NotVipTipDialogViewModel : DialogViewModel
    {
        public bool ShowLogin
        {
            get { return !Account.IsLogged; }
        }
              
        public ICommand LoginCommand { get; private set; }        

        public NotVipTipDialogViewModel()
        {
            LoginCommand = new RelayCommand(() =>
            {
                CancelCommand?.Execute(null);
                Account.DisplayLogin();
            });
        }
    }
}
