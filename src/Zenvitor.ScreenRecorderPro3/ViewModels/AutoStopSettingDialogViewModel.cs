/*
 * Holds the auto-stop dialog's state and writes it to AppSettings when OK is pressed. The
 * constructor loads the stored mode (off, time or size), the time or file size and the
 * complete-action index from AppSettings, and the bound properties then carry the user's edits.
 * OnOK calls SaveTheChoose, which picks one mode, stores its value, reports a changed mode through
 * SetBehavoir and sends settings statistics when auto-stop is on and something changed.
 * CompletedAction stays in step with SelectedCompleteActionIndex through two parallel arrays.
 */
using System;
using System.Collections.Generic;
using static Zenvitor.ScreenRecorderPro3.Models.ScheduleTask;
using System.Windows;
using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// Dialog settings for stopping recording automatically by time or by file size, plus the
    /// action to take after it stops.
    /// </summary>
    internal class AutoStopSettingDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// These values match the codes stored in AppSettings.AutoStopRecord.
        /// </summary>
        public enum enumAutoStopValue
        {
            NotAutoStop = 0,
            AutoStopByTime = 1,
            AutoStopByFileSize = 2
        }

        /// <summary>
        /// These defaults, square corners and 20-pixel padding, stay in place only on Windows 10.
        /// The constructor replaces both on other systems.
        /// </summary>
        private CornerRadius winChromeRadius = new CornerRadius(0);
        public CornerRadius WinChromeRadius
        {
            get { return winChromeRadius; }
            set
            {
                Set("WinChromeRadius", ref winChromeRadius, value);
            }
        }

        private Thickness winChromePadding = new Thickness(20);
        public Thickness WinChromePadding
        {
            get { return winChromePadding; }
            set
            {
                Set("WinChromePadding", ref winChromePadding, value);
            }
        }

        private bool isAutoStopRecording = true;
        public bool IsAutoStopRecording
        {
            get { return isAutoStopRecording; }
            set
            {
                Set("IsAutoStopRecording", ref isAutoStopRecording, value);
            }
        }

        /// <summary>
        /// This flag and IsDependOnFileSize are separate fields, and setting one does not clear the
        /// other. When both are true, SaveTheChoose uses time.
        /// </summary>
        private bool isDependOnTime = true;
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
        /// The default is 600 seconds, which is 10 minutes.
        /// </summary>
        private TimeSpan recorderTime = new TimeSpan(0, 0, 600);
        /// <summary>
        /// The time is saved as whole seconds, so (int)TotalSeconds drops any fraction. For
        /// example, 90.7 seconds is stored as 90.
        /// </summary>
        public TimeSpan RecorderTime
        {
            get { return recorderTime; }
            set
            {
                Set("RecorderTime", ref recorderTime, value);
            }
        }

        /// <summary>
        /// The size is kept as text and is only parsed into a number when the dialog is saved.
        /// </summary>
        private string recorderFileSize = "10";
        public string RecorderFileSize
        {
            get { return recorderFileSize; }
            set
            {
                Set("RecorderFileSize", ref recorderFileSize, value);
            }
        }

        /// <summary>
        /// The initializer reads the stored flag when the object is created, so the dialog starts
        /// from the saved every-time choice.
        /// </summary>
        private bool isAutoStopEverytime = AppSettings.IsAutoStopEverytime;
        public bool IsAutoStopEverytime
        {
            get { return isAutoStopEverytime; }
            set
            {
                Set("IsAutoStopEverytime", ref isAutoStopEverytime, value);
            }
        }

        /// <summary>
        /// SaveTheChoose stores the index, not this value. This property only mirrors the entry
        /// chosen from CompleteActions.
        /// </summary>
        private TaskCompletedAction completedAction;
        public TaskCompletedAction CompletedAction
        {
            get { return completedAction; }
            set
            {
                Set("CompletedAction",ref completedAction,value);
            }
        }

        /// <summary>
        /// The order here must match CompleteActions, because both are indexed by
        /// SelectedCompleteActionIndex.
        /// </summary>
        public string[] ValidCompleteActions
        {
            get
            {
                // Each read builds a new array from the current localized strings.
                return new string[]{
                    Localization.Localization.Instance["NoOperation"],
                    Localization.Localization.Instance["ExitDormemexREC"],
                    Localization.Localization.Instance["Sleep"],
                    Localization.Localization.Instance["TaskShutdown"],
                };
            }
        }
        public TaskCompletedAction[] CompleteActions
        {
            get
            {
                // Each read builds a new array. GetCompletedAction indexes into it directly.
                return new TaskCompletedAction[]{
                    TaskCompletedAction.None,
                    TaskCompletedAction.ExitDormemexREC,
                    TaskCompletedAction.Sleep,
                    TaskCompletedAction.Shutdown,
                };
            }
        }

        /// <summary>
        /// Every branch of InitAutoStopSetting assigns the index through its setter, so
        /// CompletedAction is already derived when the constructor returns.
        /// </summary>
        private int selectedCompleteActionIndex;

        public int SelectedCompleteActionIndex
        {
            get { return selectedCompleteActionIndex; }
            // CompletedAction is derived from the index. An index outside 0 to 3 throws in
            // GetCompletedAction.
            set
            {
                Set("SelectedCompleteActionIndex",ref selectedCompleteActionIndex,value);               
                // This runs after Set, so GetCompletedAction reads the new index.
                this.CompletedAction = this.GetCompletedAction();
            }
        }


        public AutoStopSettingDialogViewModel()
        {
            // The stored settings are loaded before the chrome is adjusted. Neither step depends
            // on the other.
            InitAutoStopSetting();
            // Systems other than Windows 10 get 12-pixel rounded corners and no chrome padding.
            if (!AppSettings.IsWin10)
            {
                this.WinChromeRadius = new CornerRadius(12);
                this.WinChromePadding = new Thickness(0);
            }
        }

        private void InitAutoStopSetting()
        {
            if (AppSettings.AutoStopRecord == 1)
            {
                this.IsAutoStopRecording = true;
                this.IsDependOnTime = true;
                try
                {
                    // If building the time throws, the switch is turned off here, but the
                    // assignment to IsAutoStopRecording at the end turns it back on.
                    RecorderTime = new TimeSpan(0, 0, AppSettings.AutoStopTime);
                }
                catch (Exception)
                {
                    this.IsAutoStopRecording = false;
                }
                // A stored option outside 0 to 3 makes this assignment throw out of the
                // constructor.
                this.SelectedCompleteActionIndex = AppSettings.AutoStopCompleteOption;
                
            }
            else if (AppSettings.AutoStopRecord == 2)
            {
                this.IsAutoStopRecording = true;
                this.IsDependOnTime = false;
                this.IsDependOnFileSize = true;
                // The stored number is shown as text. For example, 250 becomes "250".
                this.RecorderFileSize = AppSettings.AutoStopFileSize.ToString();
                this.SelectedCompleteActionIndex = AppSettings.AutoStopCompleteOption;
                
            }
            else
            {
                // With no stored mode, the time and size fields keep their defaults of 600 seconds
                // and "10".
                this.IsAutoStopRecording = false;
                //第一个:在没设置自动停止录制的情况下，停止录制后没有任何操作
                this.SelectedCompleteActionIndex = 0;
            }
            // This runs after every branch, so the dialog always opens with auto-stop enabled.
            IsAutoStopRecording = true;
        }


        private void ClosingCommandImp()
        {
        }

        /// <summary>
        /// The previous mode, complete option and every-time flag are read before anything is
        /// written, so the changes can be compared after saving.
        /// </summary>
        private void SaveTheChoose()
        {
            //判断数据是否发生变化
            int autoStopRecordPre = AppSettings.AutoStopRecord;
            int autoStopCompleteOptionPre = AppSettings.AutoStopCompleteOption;
            bool isAutoStopEverytimeBak = AppSettings.IsAutoStopEverytime;


            if (IsAutoStopRecording ==false)
            {
                AppSettings.AutoStopRecord = 0;
            }
            else
            {
                // Time takes precedence over size. A zero time falls through to the size check.
                if (IsDependOnTime==true
                    && RecorderTime.TotalSeconds != 0
                    )
                {
                    AppSettings.AutoStopRecord = 1;
                    // For example, 10 minutes 30 seconds is stored as 630.
                    AppSettings.AutoStopTime = (int)RecorderTime.TotalSeconds;
                }
                else if (IsDependOnFileSize == true
                         && RecorderFileSize != "")
                {
                    int number = 0;
                    try
                    {
                        // Convert.ToInt16 accepts only -32768 to 32767. Text that is not a number
                        // or is out of that range throws, becomes 0, and switches auto-stop off.
                        number = Convert.ToInt16(RecorderFileSize);
                    }
                    catch (Exception)
                    {
                        number = 0;
                    }

                    if (number != 0)
                    {
                        AppSettings.AutoStopRecord = 2;
                        AppSettings.AutoStopFileSize = number;
                    }
                    else
                    {
                        AppSettings.AutoStopRecord = 0;
                        // The change is reported before the early return, so a switch to off is
                        // still recorded.
                        SetBehavoir(autoStopRecordPre, AppSettings.AutoStopRecord);
                        // This early return skips saving the complete option and the every-time
                        // flag.
                        return;
                    }
                }
                else
                {
                    // This branch is reached when neither mode holds a usable value, for example a
                    // time of zero with the size option not chosen.
                    AppSettings.AutoStopRecord = 0;
                }
            }
            // The mode is reported only after the final value has been written.
            SetBehavoir(autoStopRecordPre, AppSettings.AutoStopRecord);

            // When auto-stop is off, the complete option is reset to 0 (no operation).
            if (AppSettings.AutoStopRecord != 0 && SelectedCompleteActionIndex >= 0)
            {
                // A negative index is never saved, and 0 is stored in its place.
                AppSettings.AutoStopCompleteOption = SelectedCompleteActionIndex;
            }
            else
            {
                AppSettings.AutoStopCompleteOption = 0;
            }

            //保存为每一次都提示
            AppSettings.IsAutoStopEverytime = IsAutoStopEverytime;

            //为了不过多使用，只对开启自动停止录制做一下统计
            if (AppSettings.AutoStopRecord != 0)
            {
                // Statistics are sent only when at least one of the three saved values differs
                // from the values captured at the start. Any mode other than 1 is reported as
                // "size", and only mode 2 can reach this point.
                if (autoStopRecordPre != AppSettings.AutoStopRecord
                    || autoStopCompleteOptionPre != AppSettings.AutoStopCompleteOption
                    || isAutoStopEverytimeBak != AppSettings.IsAutoStopEverytime)
                {
                    //widget统计设置类型，time有时间 size有大小
                    BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>
            {
                 {"auto_stop_record_setting",AppSettings.AutoStopRecord == 1 ? "time" : "size"},
                 {"auto_stop_complete_option_setting"  ,AppSettings.AutoStopCompleteOption.ToString()},
                 {"auto_stop_Is_Everytime_setting",AppSettings.IsAutoStopEverytime.ToString()}
            });
                }
            }

            
            
        }

        private void SetBehavoir(int autoStopRecordPre, int autoStopRecordCur)
        {
            // A previous value of -1 is never reported.
            if (autoStopRecordPre == -1) return;

            // Nothing is sent when the mode is unchanged. A current value outside 0 to 2 matches
            // no case and sends nothing.
            if (autoStopRecordPre != autoStopRecordCur)
            {
                switch (autoStopRecordCur)
                {
                    case 0:
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.auto_stop, "off");
                        break;
                    case 1:
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.auto_stop, "time");
                        break;
                    case 2:
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.auto_stop, "size");
                        break;
                }
            }
        }


        private TaskCompletedAction GetCompletedAction()
        {
            // A new array is indexed directly, so an index outside 0 to 3 throws here.
            return CompleteActions[SelectedCompleteActionIndex];
        }

        protected override bool OnOK()
        {
            // The result of base.OnOK is ignored. SaveTheChoose reports no failure, so OK always
            // succeeds.
            base.OnOK();
            SaveTheChoose();
            return true;
        }
    }
}
