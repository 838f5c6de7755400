/*
 * Backs the trial countdown dialog: it exposes the remaining VIP days, read from RegisterMgr on
 * each get, and a renew command.
 */
using System.Windows.Input;
using Zenvitor.CommUtilities;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.WPS;
using GalaSoft.MvvmLight.Command;
using log4net;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class TrialCountdownDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// 试用期剩余的时间，天数
        /// </summary>
        public int DaysLeft => RegisterMgr.VIPDaysLeft;

        /// <summary>
        /// 显示试用期剩余时间的文本
        /// </summary>
        private bool showTrial = true;
        public bool ShowTrial
        {
            get { return showTrial; }
            set { Set(ref showTrial, value); }
        }

        /// <summary>
        /// 续费
        /// </summary>
        public ICommand RenewCommand { get; private set; }


        /// <summary>
        /// Constructor
        /// </summary>
        public TrialCountdownDialogViewModel()
        {
            // Closes the dialog first. The payment window then opens only when the language,
            // compared in upper case, is not ChineseSimplified, so in Simplified Chinese renew
            // just closes the dialog.
            this.RenewCommand = new RelayCommand(() =>
            {
                this.CancelCommand?.Execute(null);
                if (AppSettings.Language.ToUpper() != "ChineseSimplified".ToUpper())
                    Account.DisplayPay(PurchaseSource.MainWindow);
            });
        }
    }
}
