/*
 * Shows a trial-limit tip dialog whose Content picks the message, with two commands that each run
 * the dialog's OK command and then call EvviriaModel to purchase or to log in.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class EvviriaTrialTipDialogViewModel : DialogViewModel
    {
        public enum ContentType
        {
            NeedLogin,
            Record,
            AudioAdvanced,
            Camera,
            EditSave,
            Compression,
            ScheduledTask,
            FinishRecord,
            NoiseCancel,
            /// <summary>
            /// These aliases reuse earlier values, so NoLogin equals NeedLogin and TimeOver,
            /// VipOver and FinishRecord are one value; a check against any one of them matches all.
            /// </summary>
            NoLogin = NeedLogin,
            NoviceExp = Record,
            TimeOver = FinishRecord,
            VipOver = FinishRecord,
        }

        public ContentType Content { get; set; }
        public ICommand GetVipCommand { get; private set; }
        public ICommand LoginCommand { get; private set; }
        public string Position { get; set; }
        public EvviriaTrialTipDialogViewModel()
        {
            GetVipCommand = new RelayCommand(GetVipCommandImp);
            LoginCommand = new RelayCommand(LoginCommandImp);
        }

        void GetVipCommandImp()
        {
            OKCommand.Execute(null);

            // Uses the main view model's EvviriaBuyParm when it is non-empty, otherwise
            // BehaviorStatistics.GetEvviriaBuyParam().
            EvviriaModel.Purchase(string.IsNullOrEmpty(ViewModelLocator.Instance.Main.EvviriaBuyParm)
                    ? BehaviorStatistics.GetEvviriaBuyParam() : ViewModelLocator.Instance.Main.EvviriaBuyParm);
        }

        void LoginCommandImp()
        {
            OKCommand.Execute(null);
            EvviriaModel.Login();
        }
    }
}
