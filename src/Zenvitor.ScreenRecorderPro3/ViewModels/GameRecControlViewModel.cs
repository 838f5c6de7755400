/*
 * View model for the game-recording control panel, exposing audio-source availability, frame-rate
 * settings, scheduled-task text and recorded-data size for binding. It listens to PropertyChanged
 * on the shared UIRecOptions singleton and, depending on the property name, raises the same name
 * on itself, recomputes RecDataSizeShow, or derives RecordingCtrlsVisibility from the current
 * record type. The audio commands write the chosen input and enabled flag back into UIRecOptions
 * and, when the enabled state flips, either switch the live sound source or report usage. Schedule
 * notifications arrive through OnScheduleTaskNotify and are queued onto the UI dispatcher before
 * any bound property changes. Readiness of the record model is tracked by NeedUpdateAudio, which
 * is set either in the constructor or when RecordModel.InitializeDone fires.
 */
using System;
using System.Linq;
using System.Windows;
using GalaSoft.MvvmLight;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using System.ComponentModel;
using Zenvitor.Utils.Record;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Converters;
using Zenvitor.ScreenRecorderPro3.Localization;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// Declared as an IScheduleTaskNotifyObserver. OnScheduleTaskNotify is the entry point for
    /// schedule state, while all other updates come from the commands or from UIRecOptions change
    /// events.
    /// </summary>
    internal class GameRecControlViewModel : ViewModelBase, IScheduleTaskNotifyObserver
    {
        private log4net.ILog log = log4net.LogManager.GetLogger(typeof(GameRecControlViewModel));
        /// <summary>
        /// Returns the singleton on every read, so the constructor's subscription and every read in
        /// this class use the same options object.
        /// </summary>
        public UIRecOptions UIRecOptions { get { return UIRecOptions.Instance; } }
        
        /// <summary>
        /// Only ever turned true here and never reset. The private setter raises nothing, so
        /// notification is done by hand where it is set later.
        /// </summary>
        public bool NeedUpdateAudio { get; private set; }
        public bool CanRecordMicrophone { get { return RecordModel.HasAudioRecordingDevice; } }
        /// <summary>
        /// "Both" needs a playback and a recording device at once, while each single source needs
        /// only its own device.
        /// </summary>
        public bool CanRecordBoth { get { return RecordModel.HasAudioPlaybackDevice && RecordModel.HasAudioRecordingDevice; } }
        public bool CanRecordSystem { get { return RecordModel.HasAudioPlaybackDevice; } }

        public ICommand SetGameFramerateCommand { get; private set; }
        public ICommand SetGameFramerateModeCommand { get; private set; }
        public ICommand SetAudioInputCommand { get; private set; }
        public ICommand SetAudioOptionsCommand { get; private set; }

        #region --Bindings--
        private string alreadyTip = "";
        public string AlreadyTip
        {
            get { return alreadyTip; }
            set { Set("AlreadyTip", ref alreadyTip, value); }
        }
        
        /// <summary>
        /// Starts as the localized "System" text. The constructor does not read the stored
        /// selection, so this text changes only after SetAudioInputCommandImp picks a real input.
        /// </summary>
        public string audioDescription = Localization.Localization.Get("System");
        public string AudioDescription
        {
            get { return audioDescription; }
            set { Set("AudioDescription", ref audioDescription, value); }
        }
        
        private string beginRecTip = "";
        public string BeginRecTip
        {
            get { return beginRecTip; }
            set { Set("BeginRecTip", ref beginRecTip, value); }
        }

        /// <summary>
        /// Values assigned in this class: 0 for no task, 2 for a pending countdown, 3 for a running
        /// task.
        /// </summary>
        private int scheduleTaskStatus;
        public int ScheduleTaskStatus
        {
            get { return scheduleTaskStatus; }
            set { Set("ScheduleTaskStatus", ref scheduleTaskStatus, value); }
        }

        private int scheduleTaskCountDown;
        public int ScheduleTaskCountDown
        {
            get { return scheduleTaskCountDown; }
            set { Set("ScheduleTaskCountDown", ref scheduleTaskCountDown, value); }
        }
        
        private string scheduleTaskStr = "";
        public string ScheduleTaskStr
        {
            get { return scheduleTaskStr; }
            set { Set("ScheduleTaskStr", ref scheduleTaskStr, value); }
        }
        
        private string scheduleTaskStr1 = "";
        public string ScheduleTaskStr1
        {
            get { return scheduleTaskStr1; }
            set { Set("ScheduleTaskStr1", ref scheduleTaskStr1, value); }
        }

        private bool isScheduleTaskTextLight;
        public bool IsScheduleTaskTextLight
        {
            get { return isScheduleTaskTextLight; }
            set { Set("IsScheduleTaskTextLight", ref isScheduleTaskTextLight, value); }
        }
        
        /// <summary>
        /// Shows "-" until the first RecDataSize or FreeSpaceSize change arrives.
        /// </summary>
        private string recDataSizeShow = "-";
        public string RecDataSizeShow
        {
            get { return recDataSizeShow; }
            set { Set("RecDataSizeShow", ref recDataSizeShow, value); }
        }
        
        /// <summary>
        /// Starts collapsed and changes only when UIRecOptions raises RecordingCtrlsVisibility.
        /// </summary>
        private Visibility recordingCtrlsVisibility = System.Windows.Visibility.Collapsed;
        public Visibility RecordingCtrlsVisibility
        {
            get { return recordingCtrlsVisibility; }
            set { Set("RecordingCtrlsVisibility", ref recordingCtrlsVisibility, value); }
        }
        #endregion

        public GameRecControlViewModel()
        {
            SetGameFramerateCommand = new RelayCommand<string>((param) => { SetGameFramerateCommandImp(param); });
            SetGameFramerateModeCommand = new RelayCommand<string>((param) => { SetGameFramerateModeCommandImp(param); });
            // Takes object rather than string, so a non-string parameter reaches the handler and
            // is filtered there by the "as string" cast.
            SetAudioInputCommand = new RelayCommand<object>((param) => { SetAudioInputCommandImp(param); });
            SetAudioOptionsCommand = new RelayCommand(SetAudioOptionsCommandImp);
            
            if (RecordModel.IsInitialized)
            {
                NeedUpdateAudio = true;
            }
            else
            {
                // The handler is attached only when the model is not ready yet, so bindings
                // re-read NeedUpdateAudio once initialization ends. NeedUpdateAudio is set true
                // there.
                RecordModel.InitializeDone += OnRecordModelInitializeDone;
            }
            
            UIRecOptions.PropertyChanged += OnUIRecOptionsChanged;
        }
        
        private void OnUIRecOptionsChanged(object sender, PropertyChangedEventArgs e)
        {
            // Property names not listed in this switch are ignored.
            switch (e.PropertyName)
            {
                case "SelectedAudioInput":
                case "RecordAudioEnabled":
                case "SelectedWebcamIndex":
                case "CurAudioVolume":
                    // Raised on this view model under the same name, so views bound here learn
                    // that the option changed.
                    RaisePropertyChanged(e.PropertyName);
                    break;
                case "RecDataSize":
                case "FreeSpaceSize":
                    // The display is rebuilt from both current values whichever of the two
                    // changed.
                    RecDataSizeShow = RecDataSizeConverter.ConvertDataFreeSpace(UIRecOptions.RecDataSize, UIRecOptions.FreeSpaceSize);
                    break;
                case "RecordingCtrlsVisibility":
                    if (UIRecOptions.RecordingCtrlsVisibility == Visibility.Collapsed)
                    {
                        RecordingCtrlsVisibility = System.Windows.Visibility.Collapsed;
                    }
                    else
                    {
                        // During game or window recording the recording controls stay hidden even
                        // when the options show them. With no current record, both comparisons are
                        // false and the controls show.
                        RecordingCtrlsVisibility = RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.Game
                        || RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.Window ? System.Windows.Visibility.Collapsed : System.Windows.Visibility.Visible;
                    }
                    // Each change of recording visibility also makes the audio and webcam bindings
                    // re-read.
                    OnRecordModelInitializeRecording();
                    break;
                case "NonRecordingCtrlsVisibility":
                    RaisePropertyChanged("NonRecordingCtrlsVisibility");
                    break;
            }
        }
        
        private void OnRecordModelInitializeDone()
        {
            // Set before raising, so handlers of the change already read true.
            NeedUpdateAudio = true;
            RaisePropertyChanged("NeedUpdateAudio");
            RaisePropertyChanged("NeedUpdateWebcam");
        }
        
        private void OnRecordModelInitializeRecording()
        {
            // Raises NeedUpdateAudio without changing its value, so bound consumers re-check the
            // audio state anyway.
            RaisePropertyChanged("NeedUpdateAudio");
            RaisePropertyChanged("SelectedWebcamIndex");
        }
        
        /// <summary>
        /// Each call queues its own update with the arguments captured at call time.
        /// </summary>
        public void OnScheduleTaskNotify(bool hasTask, int countDown, string taskName, bool running)
        {
			// Notifications may come from a non-UI thread, so updates are posted to the
			// dispatcher.
			Application.Current.Dispatcher.BeginInvoke(new Action(() =>
			{
				// Order matters: running wins over countdown. A countdown of zero or less with a
				// task leaves status, text and countdown from the previous call.
				if (!hasTask)
				{
					ScheduleTaskStatus = 0;
					ScheduleTaskStr = Localization.Localization.Get("TaskNoScheduleTask");
					ScheduleTaskCountDown = 0;
				}
				else if (running)
				{
					ScheduleTaskStatus = 3;
					// The localized text holds a [#name#] placeholder that is replaced by the task
					// name. The countdown text below fills [#time#] the same way.
					ScheduleTaskStr = Localization.Localization.Get("TaskRunning").Replace("[#name#]", taskName);
					ScheduleTaskCountDown = 0;
				}
				else if (countDown > 0)
				{
					ScheduleTaskStatus = 2;
					ScheduleTaskStr = Localization.Localization.Get("TaskClosestTaskCountdown").Replace("[#time#]", TimeHelper.SecondToFormattedTime(countDown));
					ScheduleTaskCountDown = countDown;
				}
				if (hasTask)
				{
					// Uses the stored countdown, which stays 0 while a task runs, so the label
					// then reads "0s".
					ScheduleTaskStr1 = string.Format("{0} ({1})  ", Localization.Localization.Get("TaskTitle"), GetTaskRestTime(ScheduleTaskCountDown));
					IsScheduleTaskTextLight = true;
				}
				else
				{
					ScheduleTaskStr1 = string.Format("{0} ({1})  ", Localization.Localization.Get("TaskTitle"), Localization.Localization.Get("OFF"));
					IsScheduleTaskTextLight = false;
				}
			}));
        }
        
        private string GetTaskRestTime(int countDown)
        {
        	// The parts are days, hours, minutes. Each is rounded up: 90 seconds gives "2min", 59
        	// minutes gives "1h", 23 hours gives "1d".
        	string[] tText = TimeHelper.SecondToFormattedTimeAddDay(countDown).Split(new char[]{':'});
        	try
    		{
        		if (tText != null)
        		{
			        // Any nonzero day count wins and hours and minutes are not read. For example,
			        // 1 day and 5 hours gives "2d".
			        if (int.Parse(tText[0]) != 0)
			        {
			        	return (int.Parse(tText[0]) + 1).ToString() + "d";
			        }
			        // Hours 1 to 22 become "2h" to "23h", and 23 rounds up to a full day.
			        if (int.Parse(tText[1]) != 0)
			        {
			        	return int.Parse(tText[1]) != 23 ? 
			        		(int.Parse(tText[1]) + 1).ToString() + "h" : "1d"; 
			        }
			        // Minutes 1 to 58 become "2min" to "59min".
			        if (int.Parse(tText[2]) != 0)
			        {
			        	return int.Parse(tText[2]) != 59 ? 
			        		(int.Parse(tText[2]) + 1).ToString() + "min" : "1h"; 
			        }
			        // Only when days, hours and minutes are all zero are the raw seconds shown.
			        return countDown.ToString() + "s";
    			}
    			else return "0s";
    		}
    		catch
    		{
    			// An empty label leaves empty parentheses in ScheduleTaskStr1, which is still
    			// highlighted because a task exists.
    			return "";
    		}

        }
        
        #region --Commands implement--
        private void SetGameFramerateCommandImp(string param)
        {
            // The TryParse result is used only after the range check passes.
            int target = 0;
            // Only whole numbers from 1 to 120 are stored; anything else leaves the current frame
            // rate as it is.
            if (!string.IsNullOrEmpty(param) && int.TryParse(param, out target) && target > 0 && target <= 120)
            {
                // For example "60" is stored, while "0", "121" or "abc" keep the previous frame
                // rate.
                AppSettings.RecGameFramerate = target;
            }
        }
        
        private void SetGameFramerateModeCommandImp(string param)
        {
            // Any value other than "1", null included, selects mode 0.
            AppSettings.RecGameFramerateMode = (param == "1") ? 1 : 0;
        }
        
        private void SetAudioInputCommandImp(object param)
        {
            string selected = param as string;
            // Unknown inputs and non-string parameters are ignored.
            if (RecordModel.AudioInputs.Contains(selected))
            {
                bool enabled = true;
                switch (selected)
                {
                    case "System":
                        // Each real input reports its own tag through WpsBehavior before any
                        // option changes, while "None" reports nothing here.
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "system");
                        break;
                    case "Microphone":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "mic");
                        break;
                    case "Both":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "both");
                        break;
                    case "None":
                        enabled = false;
                        break;
                }
                
                // Checked before RecordAudioEnabled changes; the behavior call runs after the
                // change, so it sees the new state.
                bool audioEnabledChanged = enabled != UIRecOptions.RecordAudioEnabled;
                
                // "None" disables audio but keeps the last real input selected for later
                // re-enabling.
                if (selected != "None")
                {
                    UIRecOptions.SelectedAudioInput = selected;
                    // The input key is also the localization key for its description.
                    AudioDescription = Localization.Localization.Get(selected);
                }
                // Assigned even when unchanged, so choosing a real source always leaves audio
                // turned on.
                UIRecOptions.RecordAudioEnabled = enabled;
                if (audioEnabledChanged)
                {
                    SubmitAudioEnabledBehavior();
                }
            }
        }

        private void SetAudioOptionsCommandImp()
        {
            // The click is counted and reported as "options" before the dialog opens.
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_sound_option_mainpanel", 1);
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "options");
            // The level-record flags are all turned on before the volume dialog opens.
            Models.UIRecOptions.SystemAudioLevelRecord = true;
            Models.UIRecOptions.MicrophoneLevelRecord = true;
            Models.UIRecOptions.VolumeLevelRecord = true;
            // The dialog gets the stored input, not the enabled flag, so with audio off it still
            // opens on the last real input.
            VolumeSettingDialogHelper.Show(ViewModelLocator.Instance.Main, RecordModel.ConvertAudioInput(UIRecOptions.SelectedAudioInput));
        }
        #endregion
        
        private void SubmitAudioEnabledBehavior()
        {
            // While recording, the live sound source is changed. When idle only the click and
            // on/off state are reported.
            if (!UIRecOptions.Instance.RecordAudioEnabled && RecordManager.IsRecording)
            {
                // The two recording branches depend on opposite values of RecordAudioEnabled, so
                // each call switches the live source at most once.
                RecordManager.SetRecordingSoundBehavior("None");
            }
            if (UIRecOptions.Instance.RecordAudioEnabled && RecordManager.IsRecording)
            {
                RecordManager.SetRecordingSoundBehavior(UIRecOptions.SelectedAudioInput);
            }
            if (!RecordManager.IsRecording)
            {
                // Both reports read the enabled flag that the caller has already updated.
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "sound");
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound, UIRecOptions.Instance.RecordAudioEnabled ? "on" : "off");
            }
        }
    }
}
