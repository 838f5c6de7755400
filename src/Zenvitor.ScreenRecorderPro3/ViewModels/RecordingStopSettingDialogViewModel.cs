/*
 * Keeps one shared dialog state for automatic recording stop: a duration and an action to run when
 * recording ends. Showing the dialog reloads the duration from the saved seconds in AppSettings.
 * Choosing an action index maps it through CompleteActions into CompletedAction. OK writes the
 * duration, the enabled flag and the index back to AppSettings and records a usage statistic. OK,
 * Cancel and after-close all reset the show flag, so the next show starts from the saved values.
 */
using System;
using System.Windows;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using static Zenvitor.ScreenRecorderPro3.Models.ScheduleTask;
using System.Runtime.CompilerServices;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// Singleton that holds the auto-stop duration and the action to take once recording ends.
    /// </summary>
    class RecordingStopSettingDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// Used only to serialize first creation inside Instance.
        /// </summary>
        static object mutex = new object();
        private static RecordingStopSettingDialogViewModel _instance = null;
        private bool isShowRecordingStop = false;
        private Models.ScheduleTask.TaskCompletedAction completedAction;
        /// <summary>
        /// Index into both ValidCompleteActions and CompleteActions; the constructor replaces the
        /// default 0 with the saved option.
        /// </summary>
        private int selectedCompleteActionIndex = 0;
        private bool isAutoStopRecording = false;
        private bool isFloatSource = false;
        /// <summary>
        /// Filled from AppSettings.RecorderTime on each show and written back as whole seconds on
        /// OK.
        /// </summary>
        private TimeSpan recorderTime;
        public static RecordingStopSettingDialogViewModel Instance
        {
            get
            {
                // Double-checked lock so that concurrent first calls create only one instance.
                if (_instance == null)
                {
                    lock (mutex)
                    {
                        if (_instance == null)
                        {
                            _instance = new RecordingStopSettingDialogViewModel();
                        }
                    }

                }
                return _instance;
            }
        }
        public RecordingStopSettingDialogViewModel()
        {
            // Runs before the chrome settings, and because it assigns through the
            // SelectedCompleteActionIndex setter, CompletedAction is filled as well.
            InitAutoStopSetting();
            // Windows versions other than 10 get rounded corners and no padding; Windows 10 keeps
            // the square corners and 20 px padding set by the field initializers.
            if (!AppSettings.IsWin10)
            {
                WinChromeRadius = new CornerRadius(12);
                WinChromePadding = new Thickness(0);
            }
        }

        CornerRadius winChromeRadius = new CornerRadius(0);
        public CornerRadius WinChromeRadius
        {
            get
            {
                return winChromeRadius;
            }
            set
            {
                Set("WinChromeRadius", ref winChromeRadius, value, false);
            }
        }
        Thickness winChromePadding = new Thickness(20);
        public Thickness WinChromePadding
        {
            get
            {
                return winChromePadding;
            }
            set
            {
                Set("WinChromePadding", ref winChromePadding, value, false);
            }
        }
        public bool IsShowRecordingStop
        {
            get
            {
                return isShowRecordingStop;
            }
            set
            {
                // The check reads the old value before Set runs, so only a change from false to
                // true reloads the time; assigning true again while shown keeps the current edits.
                if (IsShowRecordingStop != value)
                {
                    // Each time the dialog is shown, the duration is reloaded from the saved
                    // seconds, which throws away any unsaved edits. For example, 3725 becomes
                    // 01:02:05.
                    if(value) RecorderTime = new TimeSpan(0, 0, AppSettings.RecorderTime);
                }
                Set("IsShowRecordingStop", ref isShowRecordingStop, value, false);
            }
        }
        private bool isDependOnTime = true;
        public bool IsDependOnTime
        {
            get
            {
                return isDependOnTime;
            }
            set
            {
                Set("IsDependOnTime", ref isDependOnTime, value, false);
            }
        }
        /// <summary>
        /// A new array is built on every read, so the labels use the localized strings current at
        /// that moment.
        /// </summary>
        public string[] ValidCompleteActions
        {
            get
            {
                // Must stay in the same order as CompleteActions, because the index selected here
                // is used to look up that array.
                return new string[] { Localization.Localization.Instance["NoOperation"], Localization.Localization.Instance["ExitDormemexREC"], Localization.Localization.Instance["Sleep"],Localization.Localization.Instance["TaskShutdown"] };
            }
        }
        /// <summary>
        /// Also rebuilt on each read; position 2, for example, is Sleep, matching the third label.
        /// </summary>
        public Models.ScheduleTask.TaskCompletedAction[] CompleteActions
        {
            get
            {
                return new Models.ScheduleTask.TaskCompletedAction[] { TaskCompletedAction.None,TaskCompletedAction.ExitDormemexREC, TaskCompletedAction.Sleep,TaskCompletedAction.Shutdown };
            }
        }
        /// <summary>
        /// Derived from SelectedCompleteActionIndex; assigning it directly does not change the
        /// index or what OK saves.
        /// </summary>
        public Models.ScheduleTask.TaskCompletedAction CompletedAction
        {
            get
            {
                return completedAction;
            }
            set
            {
                Set("CompletedAction", ref completedAction, value, false);
            }
        }
        public int SelectedCompleteActionIndex
        {
            get
            {
                return selectedCompleteActionIndex;
            }
            set
            {
                Set("SelectedCompleteActionIndex", ref selectedCompleteActionIndex, value, false);
                // An index outside 0..3, for example from a corrupt AutoStopCompleteOption, throws
                // IndexOutOfRangeException.
                CompletedAction = GetCompletedAction();
            }
        }
        public bool IsAutoStopRecording
        {
            get
            {
                return isAutoStopRecording;
            }
            set
            {
                Set("IsAutoStopRecording", ref isAutoStopRecording, value, false);
            }
        }
        public bool IsFloatSource
        {
            get
            {
                return isFloatSource;
            }
            set
            {
                Set("IsFloatSource", ref isFloatSource, value, false);
            }
        }
        public TimeSpan RecorderTime
        {
            get
            {
                return recorderTime;
            }
            set
            {
                Set("RecorderTime", ref recorderTime, value, false);
            }
        }
        private void InitAutoStopSetting()
        {
            // A saved option of 3, for example, selects index 3 and sets CompletedAction to
            // Shutdown.
            SelectedCompleteActionIndex = AppSettings.AutoStopCompleteOption;

        }
        protected override bool OnOK()
        {
            base.OnOK();
            // Pressing OK always turns auto-stop on, both here and in AppSettings, whatever
            // IsAutoStopRecording held before.
            IsAutoStopRecording = true;
            // Fractional seconds are truncated when the duration is stored.
            AppSettings.RecorderTime = (int)RecorderTime.TotalSeconds;
            // A duration of 1 minute 30.7 seconds, for example, is stored as 90.
            AppSettings.IsAutoStopRecording = true;
            AppSettings.AutoStopCompleteOption = SelectedCompleteActionIndex;
            // Every close path clears the show flag so the next open reloads the time.
            IsShowRecordingStop = false;
            // The statistic is sent only after all settings are written.
            BehaviorStatistics.RealTimeSetDataNew("recording_auto_stop_setting", "1");
            return true;
        }
        protected override void OnCancel(object param)
        {
            base.OnCancel(param);
            IsShowRecordingStop = false;
        }
        /// <summary>
        /// Clearing the flag here as well means a close that goes through this path also reloads
        /// the time on the next show.
        /// </summary>
        protected override void OnAfterClose()
        {
            base.OnAfterClose();
            IsShowRecordingStop = false;
        }

        private Models.ScheduleTask.TaskCompletedAction GetCompletedAction()
        {
            // Plain array lookup; index 1 gives ExitDormemexREC.
            return CompleteActions[SelectedCompleteActionIndex];
        }
    }
}
