/*
 * Backs the dialog shown for trial recordings. It offers to buy the full version, or to keep only
 * the first trial minutes by stopping the recording. The prompt text is built once from localized
 * words and RegisterMgr.TrialRecMinutes, and constructing the dialog sets
 * UIRecOptions.TrialSaveFileDialogShow.
 */
using Zenvitor.CommUtilities;
using Zenvitor.ScreenRecorderPro3.Helpers;
using GalaSoft.MvvmLight.Command;
using System.Windows.Input;
using Zenvitor.WPS;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class TrialSaveFileDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// 保存试用录制的时间长度
        /// </summary>
        string saveTrailTimeFile = Localization.Localization.Get("Save") + " " + RegisterMgr.TrialRecMinutes.ToString() + " " + Localization.Localization.Get("TrailTimeMin");
        public string SaveTrailTimeFile
        {
            get { return saveTrailTimeFile; }
            set { Set(ref saveTrailTimeFile, value); }
        }

        /// <summary>
        /// 保存两分钟
        /// </summary>
        public ICommand SaveTwoMinCommand { get; private set; }

        /// <summary>
        /// 保存完整
        /// </summary>
        public ICommand SaveFullCommand { get; private set; }


        /// <summary>
        /// Constructor
        /// </summary>
        public TrialSaveFileDialogViewModel()
        {
            SaveFullCommand = new RelayCommand(() =>
            {
                SaveFullCommandImpl();
            });

            SaveTwoMinCommand = new RelayCommand(() =>
            {
                SaveTwoMinCommandImpl();
            });

            // The flag is set on construction; nothing in this class clears it.
            Models.UIRecOptions.TrialSaveFileDialogShow = true;
        }

        /// <summary>
        /// 保存完整
        /// </summary>
        void SaveFullCommandImpl()
        {
            // The WPS build reports a purchase click and opens the WPS purchase. Other builds
            // count the click and open the payment window. In both cases this dialog stays open.
            if (App.IsWPS)
            {
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "purchase");
                WpsModel.Purchase("header");
            }
            else
            {
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_save_full_video", "1");
                Account.DisplayPay(PurchaseSource.MainWindow);
            }
        }

        /// <summary>
        /// 保存前两分钟
        /// </summary>
        void SaveTwoMinCommandImpl()
        {
            // Closes the dialog and counts the click. It sets IsCutTrailTime before raising
            // StopRecAction, so the flag is already set when that event is raised, and then sends
            // the main window to the tray.
            CloseCommand.Execute(null);
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_save_two_video", "1");
            Models.UIRecOptions.IsCutTrailTime = true;
            Models.UIRecOptions.Instance.RaiseEvent("StopRecAction");
            ViewModelLocator.Instance.Main.CloseToTray();
        }
    }
}
