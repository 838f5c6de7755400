/*
 * Drives a trial tip dialog whose Content selects the message to show; both commands close the
 * dialog through OKCommand first and then hand off to WpsModel, with Position passed on to
 * Purchase.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Properties;
using GalaSoft.MvvmLight.Command;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class WpsTrialTipDialogViewModel : DialogViewModel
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
            /// Aliases share values: NoLogin is 0 like NeedLogin, NoviceExp is 1 like Record, and
            /// TimeOver and VipOver are 7 like FinishRecord, so comparisons cannot tell them apart.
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

        public WpsTrialTipDialogViewModel()
        {
            GetVipCommand = new RelayCommand(GetVipCommandImp);
            LoginCommand = new RelayCommand(LoginCommandImp);
        }

        private void GetVipCommandImp()
        {
            OKCommand.Execute(null);
            WpsModel.Purchase(Position);
        }

        private void LoginCommandImp()
        {
            OKCommand.Execute(null);
            WpsModel.Login();
        }        
    }
}
