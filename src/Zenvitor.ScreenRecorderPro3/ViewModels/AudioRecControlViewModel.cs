/*
 * Backs the audio part of the recorder's main panel. It turns user picks of audio source into
 * shared recording options and usage events, and tells the recorder when the source changes during
 * a recording. It turns schedule-task notices into status text and a rounded time-left label on
 * the UI thread. It also builds waveform sample arrays for display when no recording is running.
 * Changes to the shared UIRecOptions singleton reach this view model through its PropertyChanged
 * handler, which the constructor subscribes.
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
    internal class AudioRecControlViewModel : ViewModelBase 
    {
        private log4net.ILog log = log4net.LogManager.GetLogger(typeof(ScreenRecControlViewModel));
        public UIRecOptions UIRecOptions { get { return UIRecOptions.Instance; } }
        public MainWindowViewModel MainWindow { get { return ViewModelLocator.Instance.Main; } }

        public bool NeedUpdateAudio { get; private set; }

        public ICommand SetAudioInputCommand { get; private set; }
        public ICommand SetAudioOptionsCommand { get; private set; }
        
        /// <summary>
        /// Each of these three flags comes straight from the device availability that RecordModel
        /// reports; "Both" needs a playback and a recording device.
        /// </summary>
        public bool CanRecordMicrophone { get { return RecordModel.HasAudioRecordingDevice; } }
        public bool CanRecordBoth { get { return RecordModel.HasAudioPlaybackDevice && RecordModel.HasAudioRecordingDevice; } }
        public bool CanRecordSystem { get { return RecordModel.HasAudioPlaybackDevice; } }

        #region --Bindings--
        private bool checkingAudioWaveData = true;
        public bool CheckingAudioWaveData
        {
            get { return checkingAudioWaveData; }
            set { Set("CheckingAudioWaveData", ref checkingAudioWaveData, value); }
        }

        /// <summary>
        /// Starts as the localized text for the "System" key; SetAudioInputCommandImp and
        /// UpdateHotkeyStr later replace it with the localized name of the selected source.
        /// </summary>
        public string audioDescription = Localization.Localization.Get("System");
        public string AudioDescription
        {
            get { return audioDescription; }
            set { Set("AudioDescription", ref audioDescription, value); }
        }
        
        private string recDataSizeShow = "-";
        public string RecDataSizeShow
        {
            get { return recDataSizeShow; }
            set { Set("RecDataSizeShow", ref recDataSizeShow, value); }
        }
        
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
        
        private bool audioHasBtn = true;
        public bool AudioHasBtn
        {
        	get { return audioHasBtn; }
        	set { Set("AudioHasBtn", ref audioHasBtn, value); }
        }
        #endregion
        
        /// <summary>
        /// Starts as an empty lambda, so raising the event needs no null check.
        /// </summary>
        public event Action HistoryMenuItemChanged = () => { };
        
        public AudioRecControlViewModel()
        {
            SetAudioInputCommand = new RelayCommand<object>((param) => { SetAudioInputCommandImp(param); });
            SetAudioOptionsCommand = new RelayCommand(SetAudioOptionsCommandImp);
            
            UIRecOptions.PropertyChanged += OnUIRecOptionsChanged;

            // NeedUpdateAudio is only set when RecordModel was already initialized when this view
            // model was built; nothing here sets it back to false.
            if (RecordModel.IsInitialized)
            {
                NeedUpdateAudio = true;
            }
        }

        private void OnUIRecOptionsChanged(object sender, PropertyChangedEventArgs e)
        {
            // The first four names are raised again under the same name on this view model, so
            // bindings to them refresh. Data and free-space changes rebuild the display string.
            // The audio button is hidden while a recording runs.
            switch (e.PropertyName)
            {
                case "SelectedAudioInput":
                case "RecordAudioEnabled":
                case "SelectedWebcamIndex":
                case "CurAudioVolume":
                    RaisePropertyChanged(e.PropertyName);
                    break;
                case "RecDataSize":
                case "FreeSpaceSize":
                    RecDataSizeShow = RecDataSizeConverter.ConvertDataFreeSpace(UIRecOptions.RecDataSize, UIRecOptions.FreeSpaceSize);
                    break;
                case "NonRecordingCtrlsVisibility":
                    RaisePropertyChanged("NonRecordingCtrlsVisibility");
                    break;
                case "IsRecording":
                	AudioHasBtn = !UIRecOptions.IsRecording;
                	break;
            }
        }
        
        private void SetAudioInputCommandImp(object param)
        {
            string selected = param as string;
            // Only names listed in RecordModel.AudioInputs are acted on. Any other parameter,
            // including one that is not a string, changes nothing.
            if (RecordModel.AudioInputs.Contains(selected))
            {
                bool enabled = true;
                switch (selected)
                {
                    case "System":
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
                
                // Compared before RecordAudioEnabled is assigned below, so it holds whether this
                // click switched audio on or off.
                bool audioEnabledChanged = enabled != UIRecOptions.RecordAudioEnabled;
                
                // "None" only turns audio off. The previous source and its description stay, so a
                // later pick other than "None" turns audio back on with a source already set.
                if (selected != "None")
                {
                    UIRecOptions.SelectedAudioInput = selected;
                    AudioDescription = Localization.Localization.Get(selected);
                }
                UIRecOptions.RecordAudioEnabled = enabled;
                
                // Runs after RecordAudioEnabled and SelectedAudioInput are assigned, so
                // SubmitAudioEnabledBehavior sees the new values.
                if (audioEnabledChanged)
                {
                    SubmitAudioEnabledBehavior();
                }
            }
        }
        
        private void SetAudioOptionsCommandImp()
        {
            // Counts the click and sends a usage event. It then sets the three static level-record
            // flags before opening the volume dialog for the current source.
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_sound_option_mainpanel", 1);
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "options");
            Models.UIRecOptions.SystemAudioLevelRecord = true;
            Models.UIRecOptions.MicrophoneLevelRecord = true;
            Models.UIRecOptions.VolumeLevelRecord = true;
            VolumeSettingDialogHelper.Show(ViewModelLocator.Instance.Main, RecordModel.ConvertAudioInput(UIRecOptions.SelectedAudioInput));
        }
        
        private void SubmitAudioEnabledBehavior()
        {
            // While recording, the recorder is told the new sound setting: "None" when audio is
            // off, otherwise the selected source. When not recording, two usage events are sent
            // instead.
            if (!UIRecOptions.Instance.RecordAudioEnabled && RecordManager.IsRecording)
            {
                RecordManager.SetRecordingSoundBehavior("None");
            }
            if (UIRecOptions.Instance.RecordAudioEnabled && RecordManager.IsRecording)
            {
                RecordManager.SetRecordingSoundBehavior(UIRecOptions.SelectedAudioInput);
            }
            if (!RecordManager.IsRecording)
            {
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "sound");
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound, UIRecOptions.Instance.RecordAudioEnabled ? "on" : "off");
            }
        }
        
        public void OnScheduleTaskNotify(bool hasTask, int countDown, string taskName, bool running)
        {
			// BeginInvoke queues the updates on the UI dispatcher, so the bound properties change
			// on the UI thread whatever thread calls this.
			Application.Current.Dispatcher.BeginInvoke(new Action(() =>
			{
				// Status 0 means no task, 3 means a task is running and 2 means a countdown. With
				// a task that is not running and a countdown of 0 or less, none of the three
				// branches runs, so the status, text and countdown keep their earlier values.
				if (!hasTask)
				{
					ScheduleTaskStatus = 0;
					ScheduleTaskStr = Localization.Localization.Get("TaskNoScheduleTask");
					ScheduleTaskCountDown = 0;
				}
				else if (running)
				{
					ScheduleTaskStatus = 3;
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
					// Uses the stored ScheduleTaskCountDown, not the argument, so a running task
					// is labelled with the time left for a countdown of 0.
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
        
        /// <summary>
        /// Reads the first three colon-separated fields of the formatted time. It returns the first
        /// non-zero field plus one, with "d", "h" or "min". A field of 23 hours becomes "1d", and
        /// 59 minutes becomes "1h". For example, fields "0","5",… give "6h". If all three are zero,
        /// it returns the raw seconds with "s". A parse error or fewer than three fields returns
        /// "".
        /// </summary>
        private string GetTaskRestTime(int countDown)
        {
        	string[] tText = TimeHelper.SecondToFormattedTimeAddDay(countDown).Split(new char[]{':'});
        	try
    		{
        		if (tText != null)
        		{
			        if (int.Parse(tText[0]) != 0)
			        {
			        	return (int.Parse(tText[0]) + 1).ToString() + "d";
			        }
			        if (int.Parse(tText[1]) != 0)
			        {
			        	return int.Parse(tText[1]) != 23 ? 
			        		(int.Parse(tText[1]) + 1).ToString() + "h" : "1d"; 
			        }
			        if (int.Parse(tText[2]) != 0)
			        {
			        	return int.Parse(tText[2]) != 59 ? 
			        		(int.Parse(tText[2]) + 1).ToString() + "min" : "1h"; 
			        }
			        return countDown.ToString() + "s";
    			}
    			else return "0s";
    		}
    		catch
    		{
    			return "";
    		}

        }
        
        public int[] GetAudioWareDataPairSwapped()
        {
            // Takes 154 waveform samples and swaps each adjacent pair.
            return ChangeValueLocation(GetAudioWareDataForNotRecording(154));
        }
        
        public int[] GetAudioWareDataForNotRecording(int length)
        {
            // With audio off, returns a zero array of the requested length, so callers always get
            // an array.
            if (!UIRecOptions.Instance.RecordAudioEnabled)
            {
                return new int[length];
            }
            int[] systemAudioWaveData = RecordManager.GetSystemAudioWaveData(length);
            int[] micAudioWaveData = RecordManager.GetMicAudioWaveData(length);
            switch (UIRecOptions.Instance.SelectedAudioInput)
            {
                case "Both":
                    // "Both" adds the two sources sample by sample, e.g. system 3 and mic 4 give
                    // 7. If either source returns null, the other is used alone. If both are null,
                    // a zero array is returned.
                    if (systemAudioWaveData != null && micAudioWaveData != null)
                    {
                        int[] summed = new int[length];
                        for (int i = 0; i < length; i++)
                        {
                            summed[i] = systemAudioWaveData[i] + micAudioWaveData[i];
                        }
                        return summed;
                    }
                    return systemAudioWaveData ?? micAudioWaveData ?? new int[length];
                case "System":
                    return systemAudioWaveData ?? new int[length];
                case "Microphone":
                    return micAudioWaveData ?? new int[length];
                default:
                    return new int[length];
            }
        }
        
        /// <summary>
        /// Swaps neighbours pairwise: [1,2,3,4,5] becomes [2,1,4,3,5]. With an odd length, the last
        /// element stays in place. A null input returns null.
        /// </summary>
        public int[] ChangeValueLocation(int[] value)
        {
            if (value != null)
            {
                int[] swapped = new int[value.Length];
                for (int i = 0; i < value.Length; i++)
                {
                    if (i % 2 == 0 && i <= value.Length - 2)
                    {
                        swapped[i + 1] = value[i];
                        swapped[i] = value[i + 1];
                    }
                    else if (i == value.Length - 1)
                    {
                        swapped[i] = value[i];
                    }
                }
                return swapped;
            }
            return null;
        }
        
        public void UpdateHotkeyStr()
        {
            // Rebuilds the localized description only when the stored source is still a listed
            // input, so an unknown value leaves the old text.
            if (RecordModel.AudioInputs.Contains(UIRecOptions.SelectedAudioInput))
            {
                AudioDescription = Localization.Localization.Get(UIRecOptions.SelectedAudioInput);
            }
        }
    }
}
