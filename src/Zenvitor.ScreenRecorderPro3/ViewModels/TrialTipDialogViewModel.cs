/*
 * Backs the dialog that tells a trial user about recording limits. It offers register and login
 * commands, and each closes the dialog before opening the account window.
 */
using System;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using Zenvitor.CommUtilities;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.WPS;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class TrialTipDialogViewModel : DialogViewModel
    {
        public String ProductNameStr => App.Name;

        /// <summary>
        /// 显示"试用录制功能限制"文本
        /// </summary>
        private bool showTrial = true;
        public bool ShowTrial
        {
            get { return showTrial; }
            set { Set(ref showTrial, value); }
        }

        /// <summary>
        /// 注册
        /// </summary>
        public ICommand RegisterCommand { get; private set; }

        /// <summary>
        /// 登录
        /// </summary>
        public ICommand LoginCommand { get; private set; }


        /// <summary>
        /// Constructor
        /// </summary>
        public TrialTipDialogViewModel()
        {
            this.RegisterCommand = new RelayCommand(() =>
             {
                 this.CancelCommand?.Execute(null);
                 Account.DisplayRegister();
             });

            // After the login display call returns, and only when AppSettings.DiffUnBuy is false,
            // it shows either the non-VIP limit dialog or the activation page, depending on
            // IsActivationCodePage.
            this.LoginCommand = new RelayCommand(() =>
            {
                this.CancelCommand?.Execute(null);
                Account.DisplayLogin();
                if (!AppSettings.DiffUnBuy)
                {
                    if (!AppSettings.IsActivationCodePage)
                    {
                        NotVipFunctionLimitDialogHelper.Show(ViewModelLocator.Instance.Main, false);
                    }
                    else
                    {
                        Account.DisplayActivate();
                    }
                }
            });
        }
    }
}
