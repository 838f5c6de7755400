/*
 * Holds the two close-behaviour choices shown by the close-action dialog, each read from
 * AppSettings when the dialog is created.
 */
namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class CloseActionDialogViewModel : DialogViewModel
    {
        #region Properties
        /// <summary>
        /// Inverts AppSettings.ExitConfirm, so true here means closing without asking. Nothing in
        /// this class writes either value back.
        /// </summary>
        private bool closeNotConfirm = !AppSettings.ExitConfirm;
        public bool CloseNotConfirm
        {
            get
            {
                return closeNotConfirm;
            }
            set
            {
                Set(ref closeNotConfirm, value);
            }
        }

        private bool closeToTray = AppSettings.CloseToTray;
        public bool CloseToTray
        {
            get
            {
                return closeToTray;
            }
            set
            {
                Set(ref closeToTray, value);
            }
        }
        #endregion

        #region 构造函数
        public CloseActionDialogViewModel()
        {
        }
        #endregion
    }
}
