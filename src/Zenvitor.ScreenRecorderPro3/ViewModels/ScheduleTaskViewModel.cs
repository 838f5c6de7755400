/*
 * Backs the dialog for creating or editing a scheduled recording task, taking the task's fields
 * from ScheduleTask and adding selection state on top. Selection indexes for audio input, camera
 * and completion action are each turned into the underlying task value by their setters, so the
 * index and the stored value move together. The weekday properties have no fields of their own and
 * read and write the DaysOn list directly. The edit constructor copies an existing task and then
 * fills missing audio, webcam and region choices with usable defaults. Validte checks the edited
 * values, and SaveData folds a chosen stop time back into Duration and StopTimeType.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Models.Option;
using GalaSoft.MvvmLight.Command;
using MvvmDialogs;
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Input;
using System.ComponentModel;
using System.Collections.Generic;
using System.Windows;
using Zenvitor.Utils.Record;
using System.Threading.Tasks;
using System.Threading;
using static Zenvitor.ScreenRecorderPro3.Models.ScheduleTask;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class ScheduleTaskViewModel : ScheduleTask, IModalDialogViewModel
    {
        #region Enums

        /// <summary>
        /// Result of Validte, which reports only the first failing check in the order the checks
        /// run there.
        /// </summary>
        public enum ValidateErrorCode
        {
            NoError,
            EmptyName,
            DuplicateName,
            InvalidStartTime,
            InvalidDuration,
            InvalidStopTime,
            InvalidRegion,
            RegionNeed,
            TimeOverlapped,
            DailyDaysNotSet,
        }

        #endregion

        /// <summary>
        /// Stop-mode flags for the two stop modes. A new task starts in duration mode, and the edit
        /// constructor sets them as exact opposites from the stored StopTimeType.
        /// </summary>
        private bool stopByTime = false;

        private bool stopByDuration = true;

        /// <summary>
        /// Device behind SelectedCameraIndex, refreshed only by UpdateSelectedCamera. It is null
        /// when no valid camera index is selected, and then the webcam settings command does
        /// nothing.
        /// </summary>
        private WebCamDevice _selectedWebcamDevice = null;

        public bool? DialogResult { get; private set; }

        /// <summary>
        /// With no original task, this sets up a new one: the first valid audio input and first
        /// webcam when any exist, the first completion action and the first screen device.
        /// </summary>
        public ScheduleTaskViewModel()
        {
            CreateCommands();

            // Setting the index also sets AudioInput through the setter; -1 leaves AudioInput at
            // None.
            SelectedAudioInputIndex = (ValidAudioInputs.Length > 0) ? 0 : -1;
            SelectedCameraIndex = (ValidCameras.Length > 0) ? 0 : -1;
            SelectedCompleteActionIndex = 0;
            // Indexing [0] requires at least one screen device.
            ChosenScreen = UIRecOptions.Instance.AllScreenDevices[0];
            Webcam = WebcamModel.Instance.WebcamDevices.Length > 0 ? WebcamModel.Instance.WebcamDevices[0].Name : "";
            // Webcam was just set to the first device's name, so this resolves to 0 with a camera
            // and -1 without one. The setter then refreshes the device, Webcam and
            // HasSelectedWebcam.
            SelectedCameraIndex = GetSelectedCameraIndex(Webcam);

            // Devices are checked after the defaults are set, so a machine without audio inputs or
            // cameras never starts with those sources switched on.
            if (!IsAudioEnable)
            {
                IsUseAudio = false;
            }

            if (!IsCaneraEnable)
            {
                IsUseCamera = false;
            }

            this.PropertyChanged += OnPropertyChanged;
        }

        /// <summary>
        /// Edits an existing task: its fields are copied in, and the original is kept so validation
        /// can recognise the task's own name.
        /// </summary>
        public ScheduleTaskViewModel(ScheduleTask task)
        {
            CreateCommands();

            _originalTask = task;
            CopyData(_originalTask);

            // Stop mode comes from the stored StopTimeType; any value other than StopTime means
            // duration mode.
            StopByTime = StopTimeType == ScheduleTask.TaskStopTimeType.StopTime;

            StopByDuration = !StopByTime;

            // The stop-time value is seeded from the duration. For example, a start of 10:00:00
            // with Duration 5400 gives 11:30:00.
            StopTime = StartTime.AddSeconds(Duration);

            // A task saved without audio still gets a selected input, so turning audio on later
            // has a value, while IsUseAudio keeps it off. With no valid inputs the index is -1 and
            // AudioInput stays None.
            if (AudioInput == enumAudioInput.None)
            {
                IsUseAudio = false;

                SelectedAudioInputIndex = (ValidAudioInputs.Length > 0) ? 0 : -1;
                AudioInput = GetSelectedAudioInput();
            }

            // An empty stored webcam falls back to the first device name, or stays empty when
            // there are no cameras.
            if (Webcam == "")
            {
                Webcam = WebcamModel.Instance.WebcamDevices.Length > 0 ? WebcamModel.Instance.WebcamDevices[0].Name : "";
            }

            // A task without a screen region gets the screen source turned off, and RegionMode is
            // reset to Fullscreen so the region choice has a concrete default.
            if (RegionMode == RecordModel.SupportedRegionMode.None)
            {
                IsUseScreen = false;
                RegionMode = RecordModel.SupportedRegionMode.Fullscreen;
            }

            // Indexes are rebuilt from the copied values. A stored camera name that is not among
            // the current devices gives -1, and the camera setter then clears Webcam to an empty
            // string.
            SelectedAudioInputIndex = GetSelectedAudioInputIndex(AudioInput);
            SelectedCameraIndex = GetSelectedCameraIndex(Webcam);
            // A stored action missing from CompleteActions gives IndexOf -1, which Math.Max turns
            // into 0, the no-operation entry.
            SelectedCompleteActionIndex = Math.Max(0, Array.IndexOf(CompleteActions, CompletedAction));

            if (!IsAudioEnable)
            {
                IsUseAudio = false;
            }

            if (!IsCaneraEnable)
            {
                IsUseCamera = false;
            }

            this.PropertyChanged += OnPropertyChanged;
        }

        public bool StopByDuration { get => this.stopByDuration; set => Set(nameof(StopByDuration), ref this.stopByDuration, value); }
        /// <summary>
        /// Both availability flags are recomputed on each read from the current device lists.
        /// </summary>
        public bool IsCaneraEnable => WebcamModel.Instance.WebcamDevices.Length > 0 ? true : false;

        public bool IsAudioEnable => ValidAudioInputs.Count() > 0 ? true : false;

        public bool StopByTime { get => this.stopByTime; set => Set(nameof(StopByTime), ref this.stopByTime, value); }

        /// <summary>
        /// Only meaningful in stop-by-time mode. SaveData converts it to Duration, and Validte
        /// compares it with StartTime.
        /// </summary>
        public DateTime StopTime { get => this.stopTime; set => this.Set(nameof(StopTime), ref this.stopTime, value); }

        private DateTime stopTime = DateTime.Now;

        /// <summary>
        /// Rebuilt on every read from RecordModel.AudioInputs: "System" needs a playback device,
        /// "Microphone" needs a recording device, "Both" needs both, and "None" is never offered.
        /// Indexes into this array depend on the devices present at the moment, so they can shift
        /// when devices change.
        /// </summary>
        public string[] ValidAudioInputs
        {
            get
            {
                var list = RecordModel.AudioInputs.ToList();

                if (!RecordModel.HasAudioPlaybackDevice)
                {
                    list.Remove("System");
                    // List.Remove ignores absent entries, so removing "Both" in both branches is
                    // harmless.
                    list.Remove("Both");
                }

                if (!RecordModel.HasAudioRecordingDevice)
                {
                    list.Remove("Microphone");
                    list.Remove("Both");
                }

                list.Remove("None");

                return list.ToArray();
            }
        }

        private int selectedAudioInputIndex = -1;

        /// <summary>
        /// The setter stores the index first because GetSelectedAudioInput reads it back to derive
        /// AudioInput.
        /// </summary>
        public int SelectedAudioInputIndex
        {
            get => this.selectedAudioInputIndex;

            set
            {
                this.Set(nameof(SelectedAudioInputIndex), ref this.selectedAudioInputIndex, value);
                AudioInput = GetSelectedAudioInput();
            }
        }

        /// <summary>
        /// Webcam device names in device order, so an index here is also an index into
        /// WebcamDevices.
        /// </summary>
        public string[] ValidCameras
        {
            get
            {
                List<string> list = new List<string>();

                list.AddRange(WebcamModel.Instance.WebcamDevices.Select((wd) => wd.Name));

                return list.ToArray();
            }
        }

        private bool hasSelectedWebcam;

        public bool HasSelectedWebcam { get => this.hasSelectedWebcam; set => Set(nameof(HasSelectedWebcam), ref this.hasSelectedWebcam, value); }

        private int selectedCameraIndex = -1;

        /// <summary>
        /// UpdateSelectedCamera runs on every assignment, even with an unchanged index, so the
        /// device, Webcam and HasSelectedWebcam are resynced each time.
        /// </summary>
        public int SelectedCameraIndex
        {
            get => this.selectedCameraIndex;

            set
            {
                Set(nameof(SelectedCameraIndex), ref this.selectedCameraIndex, value);
                UpdateSelectedCamera();
            }
        }

        public bool IsShowScreenDevices { get => isShowScreenDevices; set => Set(nameof(IsShowScreenDevices), ref this.isShowScreenDevices, value); }


        /// <summary>
        /// Display labels, parallel by position to CompleteActions. SelectedCompleteActionIndex
        /// indexes both, so the two arrays must be reordered together.
        /// </summary>
        public string[] ValidCompleteActions => new string[]
        {
            Localization.Localization.Instance["NoOperation"],
            Localization.Localization.Instance["Exit"] + " " + App.Name,
            Localization.Localization.Instance["Sleep"],
            Localization.Localization.Instance["TaskShutdown"]
        };

        public ScheduleTask.TaskCompletedAction[] CompleteActions => new ScheduleTask.TaskCompletedAction[]
        {
            ScheduleTask.TaskCompletedAction.None,
            ScheduleTask.TaskCompletedAction.ExitPriveVel,
            ScheduleTask.TaskCompletedAction.Sleep,
            ScheduleTask.TaskCompletedAction.Shutdown,
        };

        /// <summary>
        /// Each screen device becomes a ScreenOption carrying its position in AllScreenDevices.
        /// IndexOf finds the first match, so identical entries share the first one's index.
        /// </summary>
        public object ScreenDevices => UIRecOptions.Instance.AllScreenDevices.Select(device => new ScreenOption(device, device, UIRecOptions.Instance.AllScreenDevices.ToList().IndexOf(device))).ToList();


        private int selectedCompleteActionIndex = -1;

        /// <summary>
        /// The action is looked up directly by index, so only 0 to 3 can be assigned; any other
        /// value throws from the array access.
        /// </summary>
        public int SelectedCompleteActionIndex
        {
            get => selectedCompleteActionIndex;
            set
            {
                Set(nameof(SelectedCompleteActionIndex), ref this.selectedCompleteActionIndex, value);
                CompletedAction = GetCompletedAction();
            }
        }

        private bool isShowScreenDevices = true;
        private bool isSettingDaily = false;
        /// <summary>
        /// Set while a toggle-off is settling; see IsSettingDaily.
        /// </summary>
        private bool updatingIsSettingDaily = false;

        /// <summary>
        /// Turning this off raises updatingIsSettingDaily for about 600 ms on a background task,
        /// and SetDailyCommand ignores toggles during that time. A command fired right after the
        /// property was cleared therefore does not switch it straight back on.
        /// </summary>
        public bool IsSettingDaily
        {
            get { return isSettingDaily; }
            set
            {
                Set(nameof(IsSettingDaily), ref isSettingDaily, value);
                if (!isSettingDaily)
                {
                    updatingIsSettingDaily = true;
                    Task.Factory.StartNew(() => { Thread.Sleep(600); updatingIsSettingDaily = false; });
                }
            }
        }

        private bool updatingIsSettingRepeat = false;

        private bool isSettingRepeat = false;

        /// <summary>
        /// Same 600 ms guard as IsSettingDaily, paired with SetRepeatCommand.
        /// </summary>
        public bool IsSettingRepeat
        {
            get { return isSettingRepeat; }
            set
            {
                Set(nameof(IsSettingRepeat), ref isSettingRepeat, value);
                if (!isSettingRepeat)
                {
                    updatingIsSettingRepeat = true;
                    Task.Factory.StartNew(() => { Thread.Sleep(600); updatingIsSettingRepeat = false; });
                }
            }
        }

        /// <summary>
        /// The weekday properties store nothing themselves: the value is whether the day number is
        /// in DaysOn, with 0 for Sunday through 6 for Saturday. Each setter copies the current
        /// value into a local only so SetDailyDay can compare it with the new one.
        /// </summary>
        public bool IsSunday
        {
            get
            {
                return DaysOn.Contains(0);
            }
            set
            {
                bool field = IsSunday;
                SetDailyDay(nameof(IsSunday), ref field, value, 0);
            }
        }

        public bool IsMonday
        {
            get
            {
                return DaysOn.Contains(1);
            }
            set
            {
                bool field = IsMonday;
                SetDailyDay(nameof(IsMonday), ref field, value, 1);
            }
        }

        public bool IsTuesday
        {
            get
            {
                return DaysOn.Contains(2);
            }
            set
            {
                bool field = IsTuesday;
                SetDailyDay(nameof(IsTuesday), ref field, value, 2);
            }
        }

        public bool IsWednesday
        {
            get
            {
                return DaysOn.Contains(3);
            }
            set
            {
                bool field = IsWednesday;
                SetDailyDay(nameof(IsWednesday), ref field, value, 3);
            }
        }

        public bool IsThursday
        {
            get
            {
                return DaysOn.Contains(4);
            }
            set
            {
                bool field = IsThursday;
                SetDailyDay(nameof(IsThursday), ref field, value, 4);
            }
        }

        public bool IsFriday
        {
            get
            {
                return DaysOn.Contains(5);
            }
            set
            {
                bool field = IsFriday;
                SetDailyDay(nameof(IsFriday), ref field, value, 5);
            }
        }

        public bool IsSaturday
        {
            get
            {
                return DaysOn.Contains(6);
            }
            set
            {
                bool field = IsSaturday;
                SetDailyDay(nameof(IsSaturday), ref field, value, 6);
            }
        }

        /// <summary>
        /// The default shows date and time. WeekRepeatCommandImp switches it to time only while
        /// Daily is on, matching the time-of-day comparison Validte uses for daily tasks.
        /// </summary>
        private string startStopTimeCustomFormat = "yyyy-MM-dd HH : mm : ss";

        public string StartStopTimeCustomFormat
        {
            get => startStopTimeCustomFormat;
            set => Set(nameof(StartStopTimeCustomFormat), ref startStopTimeCustomFormat, value);
        }

        public ICommand SetRegionModeCommand { get; private set; }

        public ICommand SetFullscreenCommand { get; private set; }

        public ICommand SetDailyCommand { get; private set; }

        public ICommand SetRepeatCommand { get; private set; }

        public ICommand SetWebcamCommand { get; private set; }

        public ICommand WeekRepeatCommand { get; private set; }

        void CreateCommands()
        {
            this.SetRegionModeCommand = new RelayCommand<string>((string param) => { SetRegionModeCommandImp(param); });
            this.SetFullscreenCommand = new RelayCommand<string>((string param) => { SetFullscreenCommandImp(param); });
            this.SetDailyCommand = new RelayCommand(() => { this.SetDailyCommandImp(); });
            this.SetRepeatCommand = new RelayCommand(() => { this.SetRepeatCommandImp(); });
            this.SetWebcamCommand = new RelayCommand<object>((object o) => { this.SetWebcamCommandImp(o); });
            this.WeekRepeatCommand = new RelayCommand<string>((string param) => { this.WeekRepeatCommandImp(param); });
        }

        /// <summary>
        /// Dispatches on the name passed as the command parameter; any other string does nothing.
        /// </summary>
        void WeekRepeatCommandImp(string param)
        {
            switch (param)
            {
                // Daily is read as already updated, and all seven days are set to match it. Daily
                // on checks every weekday, and Daily off empties DaysOn.
                case "Daily":
                    StartStopTimeCustomFormat = Daily ? "HH : mm : ss" : "yyyy-MM-dd HH : mm : ss"; ;
                    IsSunday = Daily;
                    IsMonday = Daily;
                    IsTuesday = Daily;
                    IsWednesday = Daily;
                    IsThursday = Daily;
                    IsFriday = Daily;
                    IsSaturday = Daily;
                    break;

                case "IsSunday":
                case "IsMonday":
                case "IsFriday":
                case "IsTuesday":
                case "IsWednesday":
                case "IsThursday":
                case "IsSaturday":
                    // Daily follows the days: it stays on while at least one day is checked, so
                    // clearing the last day turns Daily off.
                    Daily = IsSunday || IsMonday || IsTuesday || IsWednesday || IsThursday || IsFriday || IsSaturday;
                    break;

                case "RegionMode":
                    // The screen-device list is shown only in Fullscreen mode.
                    IsShowScreenDevices = RegionMode == RecordModel.SupportedRegionMode.Fullscreen;
                    break;
            }
        }

        /// <summary>
        /// "0" turns the screen source off, "1" selects full screen and "2" opens region selection;
        /// any other value is ignored.
        /// </summary>
        void SetRegionModeCommandImp(string param)
        {
            if (param == "0")
            {
                RegionMode = RecordModel.SupportedRegionMode.None;
            }
            else if (param == "1")
            {
                RegionMode = RecordModel.SupportedRegionMode.Fullscreen;
            }
            else if (param == "2")
            {
                var rect = SelectRegionHelper.SelectRegion();

                // A selection with zero width or height leaves Region and RegionMode unchanged.
                if (rect.Width > 0 && rect.Height > 0)
                {
                    Region = rect;
                    RegionMode = RecordModel.SupportedRegionMode.Custom;
                }
            }
        }

        void SetFullscreenCommandImp(string param)
        {
            ChosenScreen = param;
        }

        /// <summary>
        /// Ignored while updatingIsSettingDaily is set by a recent toggle-off.
        /// </summary>
        void SetDailyCommandImp()
        {
            if (!updatingIsSettingDaily)
            {
                IsSettingDaily = !IsSettingDaily;
            }
        }

        void SetRepeatCommandImp()
        {
            if (!updatingIsSettingRepeat)
            {
                IsSettingRepeat = !IsSettingRepeat;
            }
        }

        /// <summary>
        /// Opens the selected webcam's property page, passing the window's handle, or a zero handle
        /// when the parameter is not a Window. It does nothing when no webcam is selected.
        /// </summary>
        void SetWebcamCommandImp(object param)
        {
            Window win = param as Window;

            this._selectedWebcamDevice?.DisplayPropertyPage(win != null ? win.GetHandle() : IntPtr.Zero);
        }

        /// <summary>
        /// The index is into ValidAudioInputs, the shown list, here and below.
        /// </summary>
        enumAudioInput GetSelectedAudioInput()
        {
            var index = this.SelectedAudioInputIndex;
            var inputs = ValidAudioInputs;

            if (index < inputs.Length && index >= 0)
            {
                switch (inputs[index])
                {
                    case "System":
                        return enumAudioInput.SystemAudio;

                    case "Microphone":
                        return enumAudioInput.Microphone;

                    case "Both":
                        return enumAudioInput.Both;

                    default:
                        return enumAudioInput.None;
                }
            }

            return enumAudioInput.None;
        }

        /// <summary>
        /// Reverse of GetSelectedAudioInput. With no match it returns 0: for example, SystemAudio
        /// with a valid list of just ["Microphone"] gives 0 and so maps to Microphone. It returns
        /// -1 only when RecordModel.AudioInputs itself is empty.
        /// </summary>
        int GetSelectedAudioInputIndex(enumAudioInput input)
        {
            var inputs = ValidAudioInputs;

            for (int i = 0; i < inputs.Length; i++)
            {
                var name = inputs[i];

                if ((name == "System" && input == enumAudioInput.SystemAudio)
                    || (name == "Microphone" && input == enumAudioInput.Microphone)
                    || (name == "Both" && input == enumAudioInput.Both))
                {
                    return i;
                }
            }

            if (RecordModel.AudioInputs.Length == 0)
            {
                return -1;
            }

            return 0;
        }

        /// <summary>
        /// Matches by exact name and returns the first hit; null, empty or unknown names give -1.
        /// ValidCameras is rebuilt on each access inside the loop.
        /// </summary>
        int GetSelectedCameraIndex(string webcam)
        {
            if (!string.IsNullOrEmpty(webcam))
            {
                if (WebcamModel.Instance.WebcamDevices.Length > 0)
                {
                    for (int i = 0; i < ValidCameras.Length; i++)
                    {
                        if (ValidCameras[i] == webcam)
                        {
                            return i;
                        }
                    }
                }
            }

            return -1;
        }

        /// <summary>
        /// Out-of-range indexes, including -1, select no device, leave Webcam empty and set
        /// HasSelectedWebcam to false.
        /// </summary>
        void UpdateSelectedCamera()
        {
            var index = SelectedCameraIndex;
            this._selectedWebcamDevice = (index < WebcamModel.Instance.WebcamDevices.Length && index >= 0)
                && (WebcamModel.Instance.WebcamDevices.Length > 0)
                ? WebcamModel.Instance.WebcamDevices[index]
                : null;

            this.Webcam = _selectedWebcamDevice != null ? this._selectedWebcamDevice.Name : "";
            this.HasSelectedWebcam = this._selectedWebcamDevice != null;
        }

        ScheduleTask.TaskCompletedAction GetCompletedAction()
        {
            return this.CompleteActions[this.SelectedCompleteActionIndex];
        }

        /// <summary>
        /// Null for a new task. It is set only by the edit constructor and used by Validte to
        /// accept the task's own name.
        /// </summary>
        private ScheduleTask _originalTask = null;

        /// <summary>
        /// In stop-by-time mode the span is truncated to whole seconds, so 10:00:00 to 10:30:15.7
        /// stores 1815. In duration mode Duration is kept as entered and StopTime is left out.
        /// </summary>
        public void SaveData()
        {
            if (this.StopByTime)
            {
                var span = StopTime - StartTime;
                Duration = (int)span.TotalSeconds;
            }

            this.StopTimeType = this.StopByTime ? ScheduleTask.TaskStopTimeType.StopTime : ScheduleTask.TaskStopTimeType.Duration;
        }

        /// <summary>
        /// Runs the checks in order and returns the first failure. overlappedTaskNames is passed
        /// through to ScheduleTaskOverlapChecker.
        /// </summary>
        public ValidateErrorCode Validte(List<string> overlappedTaskNames)
        {
            if (string.IsNullOrEmpty(this.Name))
            {
                return ValidateErrorCode.EmptyName;
            }

            // An existing name is accepted only when editing with the name unchanged, so a task
            // can be saved over itself but not renamed onto another task.
            if (ScheduleTaskManager.TaskExist(this.Name))
            {
                if (_originalTask == null || this.Name != this._originalTask.Name)
                {
                    return ValidateErrorCode.DuplicateName;
                }
            }

            // A one-off task must start in the future, while a daily task must have at least one
            // day checked.
            if (((Daily && DaysOn.Count == 0) || (!Daily && StartTime < DateTime.Now)))
            {
                return ValidateErrorCode.InvalidStartTime;
            }

            if (StopByDuration && Duration == 0)
            {
                return ValidateErrorCode.InvalidDuration;
            }

            if (StopByTime)
            {
                // Daily tasks compare only the time of day, so a daily task from 23:00 to 01:00 is
                // rejected because 01:00 is not after 23:00. One-off tasks compare the full date
                // and time.
                if ((Daily && StopTime.TimeOfDay <= StartTime.TimeOfDay) || (!Daily && StopTime <= StartTime))
                {
                    return ValidateErrorCode.InvalidStopTime;
                }
            }

            // Rejects a task whose TaskRegionMode, TaskAudioInput and TaskWebcam all give nothing
            // to record. These Task-prefixed values are checked here rather than RegionMode,
            // AudioInput and Webcam.
            if (TaskRegionMode == RecordModel.SupportedRegionMode.None
                && TaskAudioInput == enumAudioInput.None && string.IsNullOrEmpty(TaskWebcam))
            {
                return ValidateErrorCode.RegionNeed;
            }

            if (TaskRegionMode == RecordModel.SupportedRegionMode.Custom)
            {
                if (Region.Width == 0 || Region.Height == 0)
                {
                    return ValidateErrorCode.InvalidRegion;
                }
            }

            if (Daily && DaysOn.Count == 0)
            {
                return ValidateErrorCode.DailyDaysNotSet;
            }

            // Builds the list of other tasks to check against. Entries with the current name or
            // the original name are dropped, so an edited task, renamed or not, is not compared
            // with its own stored copy.
            List<ScheduleTask> tasks = new List<ScheduleTask>();
            foreach (var task in ScheduleTaskManager.TaskListArray)
            {
                if (task.Name != Name)
                {
                    if (_originalTask == null || task.Name != _originalTask.Name)
                    {
                        tasks.Add(task);
                    }
                }
            }

            // The length is Duration seconds or StopTime minus StartTime, depending on the stop
            // mode. The occurrence count is RepeatStopCount only for repeats with a fixed count,
            // and 1 otherwise. Any nonzero result from the checker counts as an overlap.
            if (ScheduleTaskOverlapChecker.IsOverlapped(tasks, StartTime, StopByDuration ? TimeSpan.FromSeconds(Duration) : StopTime - StartTime, Repeat && !RepeatStopManually ? RepeatStopCount : 1, Daily, DaysOn.ToArray(), overlappedTaskNames) != 0)
            {
                return ValidateErrorCode.TimeOverlapped;
            }

            return ValidateErrorCode.NoError;
        }

        void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
        }

        /// <summary>
        /// Shared setter for the weekday properties. It does nothing when the state is unchanged;
        /// otherwise it adds the day without duplicating it or removes it, then raises change
        /// notices for the day property and DailyDetails.
        /// </summary>
        void SetDailyDay(string propertyName, ref bool field, bool value, int dayNum)
        {
            if (field != value)
            {
                field = value;
                if (field)
                {
                    if (!DaysOn.Contains(dayNum))
                        DaysOn.Add(dayNum);
                }
                else
                {
                    DaysOn.Remove(dayNum);
                }
                RaisePropertyChanged(propertyName);
                RaisePropertyChanged("DailyDetails");
            }
        }
    }
}
