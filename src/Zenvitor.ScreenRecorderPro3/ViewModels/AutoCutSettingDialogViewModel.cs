/*
 * Edits the automatic video-splitting settings, which split either by time or by file size, and
 * writes them back to AppSettings. AppSettings.AutoCutRecord holds the mode: 1 for time, 2 for
 * file size, 0 for off. InitAutoStopSetting loads the mode into the dialog's properties when the
 * dialog is constructed. OnOK calls SaveTheChoose, which may first run a trial check, then maps
 * the properties back to a mode and a value.
 */
using static Zenvitor.ScreenRecorderPro3.Models.ScheduleTask;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class AutoCutSettingDialogViewModel : DialogViewModel
    {
        bool autoCutVideo;
        public bool AutoCutVideo
        {
            get { return this.autoCutVideo; }
            set
            {
                
                Set("AutoCutVideo", ref autoCutVideo, value);
            }
        }
        public bool isDependOnTime = true;
        public bool IsDependOnTime
        {
            get { return isDependOnTime; }
            set
            {
                this.Set("IsDependOnTime", ref isDependOnTime, value);
            }
        }

        bool isDependOnFileSize = false;
        public bool IsDependOnFileSize
        {
            get { return isDependOnFileSize; }
            set
            {
                Set("IsDependOnFileSize", ref isDependOnFileSize, value);
            }
        }


        /// <summary>
        /// Default used when the saved mode is not 2. It is overwritten by
        /// AppSettings.AutoCutFileSize in mode 2.
        /// </summary>
        private int recorderCutFileSize = 500;
        public int RecorderCutFileSize
        {
            get { return recorderCutFileSize; }
            set
            {
                Set("RecorderCutFileSize", ref recorderCutFileSize, value);
            }
        }

        private bool isAutoCutEverytime = AppSettings.IsAutoCutEverytime;
        public bool IsAutoCutEverytime
        {
            get { return isAutoCutEverytime; }
            set
            {
                Set("IsAutoCutEverytime", ref isAutoCutEverytime, value);
            }
        }

        /// <summary>
        /// Default used when the saved mode is not 1. It is overwritten by AppSettings.AutoCutTime
        /// in mode 1.
        /// </summary>
        private int recorderCutTime = 60;
        public int RecorderCutTime
        {
            get { return recorderCutTime; }
            set
            {
                Set("RecorderCutTime", ref recorderCutTime, value);
            }
        }

        /// <summary>
        /// Stays true for the parameterless constructor, so the trial check in SaveTheChoose
        /// applies unless false is passed in.
        /// </summary>
        private bool isAutoCutVideoTrue = true;
        public AutoCutSettingDialogViewModel()
        {
            InitAutoStopSetting(true);
        }

        public AutoCutSettingDialogViewModel(bool isSettingAutoCutVideoTrue)
        {
            isAutoCutVideoTrue = isSettingAutoCutVideoTrue;
            InitAutoStopSetting(isSettingAutoCutVideoTrue);
        }

        protected override bool OnOK()
        {
            base.OnOK();
            // Returns false, and saves nothing, when the trial check stops the user.
            return SaveTheChoose(); 
        }

        /// <summary>
        /// For example, AutoCutRecord = 2 with AutoCutFileSize = 300 sets AutoCutVideo on, selects
        /// file size and shows 300. A mode of 1 with AutoCutTime = 0 falls to the else branch and
        /// turns AutoCutVideo off.
        /// </summary>
        private void InitAutoStopSetting(bool isSettingAutoCutVideoTrue=true)
        {
            if (AppSettings.AutoCutRecord == 1 && AppSettings.AutoCutTime != 0)
            {
                AutoCutVideo = true;
                IsDependOnTime = true;
                RecorderCutTime = AppSettings.AutoCutTime;
            }
            else if (AppSettings.AutoCutRecord == 2 && AppSettings.AutoCutFileSize != 0)
            {
                AutoCutVideo = true;
                IsDependOnTime = false;
                IsDependOnFileSize = true;
                RecorderCutFileSize = AppSettings.AutoCutFileSize;
            }
            else
            {
                AutoCutVideo = false;
            }
            // Forces the switch on regardless of the saved mode. In that case the time and size
            // choices keep whatever the branch above left.
            if (isSettingAutoCutVideoTrue)
            {
                AutoCutVideo = true;
            }
        }

        /// <summary>
        /// Time takes priority over size when both are selected, and a zero value counts as unset.
        /// For example, time selected with 0 and size selected with 500 saves mode 2 with size 500.
        /// IsAutoCutEverytime is written only when this method reaches the end.
        /// </summary>
        private bool SaveTheChoose()
        {
            if (AutoCutVideo)
            {                
                if (isAutoCutVideoTrue)
                {
                    // Runs only when AutoCutVideo is on. A false TrialRecContinue returns before
                    // any AppSettings value changes.
                    RegisterMgr.WarnTrial();
                    if (!RegisterMgr.TrialRecContinue)
                    {
                        return false;
                    }
                }

                if (IsDependOnTime && RecorderCutTime != 0)
                {
                    AppSettings.AutoCutTime = RecorderCutTime;
                    AppSettings.AutoCutRecord = 1;
                }
                else if (IsDependOnFileSize && RecorderCutFileSize!=0)
                {
                    AppSettings.AutoCutFileSize = RecorderCutFileSize;
                    AppSettings.AutoCutRecord = 2;
                }
                else
                {
                    AppSettings.AutoCutRecord = 0;
                }
            }
            else
            {
                AppSettings.AutoCutRecord = 0;
            }
            AppSettings.IsAutoCutEverytime = IsAutoCutEverytime;
            return true;
        }
    }
}
