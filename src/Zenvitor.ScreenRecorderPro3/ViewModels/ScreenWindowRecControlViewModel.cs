/*
 * Backs the recording control panel by mirroring region size, audio input, recording-control
 * visibility and scheduled-task state from the shared UIRecOptions singleton and RecordModel into
 * bindable properties. Changes flow both ways. Option changes arrive through OnUIRecOptionsChanged
 * and update this model, while edits to RegionWidth or RegionHeight pass through OnPropertyChanged
 * to recompute and write back UIRecOptions.SelectedRegion. Commands start window selection, change
 * the audio input and open audio options, and the schedule observer callback formats task text on
 * the UI thread. Audio is flagged ready either in the constructor or later, when RecordModel
 * raises InitializeDone.
 */
using Zenvitor.ScreenRecorderPro3.Converters;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using log4net;
using Zenvitor.Utils.ScreenshotLight;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class ScreenWindowRecControlViewModel : ViewModelBase, IScheduleTaskNotifyObserver
    {
        private ILog log = LogManager.GetLogger(typeof(ScreenRecControlViewModel));

        public UIRecOptions UIRecOptions => UIRecOptions.Instance;

        /// <summary>
        /// Builds up to three menu entries from the saved regions, in list order, each labelled as
        /// width x height, such as "1280x720". A rectangle is skipped when Left+Top+Width+Height
        /// sums to zero, as an all-default rectangle does, or when it is wider or taller than the
        /// combined bounds of all screens. A null list yields an empty array.
        /// </summary>
        public DrawingRectangleInfo[] HistoryRegionRectangles
        {
            get
            {
                var allScreenSize = ScreenHelper.GetAllScreenBounds().Size;
                List<DrawingRectangleInfo> records = new List<DrawingRectangleInfo>();

                if (HistoryAreaList != null)
                {
                    foreach (Rectangle r in HistoryAreaList)
                    {
                        if ((r.Left + r.Top + r.Width + r.Height != 0) && (r.Width <= allScreenSize.Width) && (r.Height <= allScreenSize.Height))
                        {
                            DrawingRectangleInfo ri = new(r.Width + "x" + r.Height, r);
                            records.Add(ri);

                            if (records.Count >= 3)
                            {
                                break;
                            }
                        }
                    }
                }

                return records.ToArray();
            }
        }

        public Rectangle[] HistoryAreaList => UIRecOptions.HistoryRegionList;

        /// <summary>
        /// Offers at most the first six known sizes, in SizeInfo.KnowSizes order, whose width and
        /// height both fit inside the combined bounds of all screens. On a 1920x1080 desktop a
        /// 2560x1440 entry is skipped and scanning continues with the next size.
        /// </summary>
        public SizeInfo[] FixedRegionSizes
        {
            get
            {
                var allScreenSize = ScreenHelper.GetAllScreenBounds().Size;
                //根据屏幕尺寸显示选项
                var sizes = new List<SizeInfo>();

                foreach (var size in SizeInfo.KnowSizes)
                {
                    if (size.Size.Width > allScreenSize.Width)
                    {
                        continue;
                    }

                    if (size.Size.Height > allScreenSize.Height)
                    {
                        continue;
                    }
                    sizes.Add(size);

                    if (sizes.Count >= 6)
                    {
                        break;
                    }
                }

                return sizes.ToArray();
            }
        }

        /// <summary>
        /// The constructor sets this without a change notification, while
        /// OnRecordModelInitializeDone sets it and raises the notification.
        /// </summary>
        public bool NeedUpdateAudio { get; private set; }

        public bool CanRecordMicrophone => RecordModel.HasAudioRecordingDevice;

        public bool CanRecordBoth => RecordModel.HasAudioPlaybackDevice && RecordModel.HasAudioRecordingDevice;

        public bool CanRecordSystem => RecordModel.HasAudioPlaybackDevice;

        private int regionWidth;
        /// <summary>
        /// The setter rounds and clamps the value through CheckWidthHeightValue before storing it.
        /// A value that actually changed reaches OnRegionWidthChanged through this object's own
        /// PropertyChanged handler.
        /// </summary>
        public int RegionWidth
        {
            get => regionWidth;

            set
            {
                Set(nameof(RegionWidth), ref regionWidth, CheckWidthHeightValue(value, UIRecOptions.MaxRegionWidth, UIRecOptions.MinRegionWidth));
            }
        }

        private int regionHeight;
        public int RegionHeight
        {
            get { return regionHeight; }
            set
            {
                Set(nameof(RegionHeight), ref regionHeight, CheckWidthHeightValue(value, UIRecOptions.MaxRegionHeight, UIRecOptions.MinRegionHeight));
            }
        }

        /// <summary>
        /// Starts with an empty handler, so it can be raised without a null check.
        /// </summary>
        public event Action HistoryMenuItemChanged = () => { };

        public string audioDescription = Localization.Localization.Get("System");
        public string AudioDescription
        {
            get => audioDescription;

            set
            {
                Set(nameof(AudioDescription), ref audioDescription, value);
            }
        }

        private string beginRecTip = "";
        public string BeginRecTip
        {
            get { return beginRecTip; }
            set { Set(nameof(BeginRecTip), ref beginRecTip, value); }
        }

        /// <summary>
        /// Holds 0 when there is no task, 2 while counting down and 3 while a task runs, as set by
        /// OnScheduleTaskNotify.
        /// </summary>
        private int scheduleTaskStatus;
        public int ScheduleTaskStatus
        {
            get { return scheduleTaskStatus; }
            set { Set(nameof(ScheduleTaskStatus), ref scheduleTaskStatus, value); }
        }

        private int scheduleTaskCountDown;
        public int ScheduleTaskCountDown
        {
            get { return scheduleTaskCountDown; }
            set { Set(nameof(ScheduleTaskCountDown), ref scheduleTaskCountDown, value); }
        }

        private string scheduleTaskStr = "";
        public string ScheduleTaskStr
        {
            get { return scheduleTaskStr; }
            set { Set(nameof(ScheduleTaskStr), ref scheduleTaskStr, value); }
        }

        private string scheduleTaskStr1 = "";
        public string ScheduleTaskStr1
        {
            get { return scheduleTaskStr1; }
            set { Set(nameof(ScheduleTaskStr1), ref scheduleTaskStr1, value); }
        }

        private bool isScheduleTaskTextLight;
        public bool IsScheduleTaskTextLight
        {
            get { return isScheduleTaskTextLight; }
            set { Set(nameof(IsScheduleTaskTextLight), ref isScheduleTaskTextLight, value); }
        }

        private string recDataSizeShow = "-";
        public string RecDataSizeShow
        {
            get => recDataSizeShow;
            set
            {
                Set(nameof(RecDataSizeShow), ref recDataSizeShow, value);
            }
        }

        private Visibility recordingCtrlsVisibility = Visibility.Collapsed;
        public Visibility RecordingCtrlsVisibility
        {
            get => recordingCtrlsVisibility;
            set
            {
                Set(nameof(RecordingCtrlsVisibility), ref recordingCtrlsVisibility, value);
            }
        }

        public ICommand LockWindowCommand { get; private set; }

        public ICommand SetAudioInputCommand { get; private set; }
        public ICommand SetAudioOptionsCommand { get; private set; }

        public ScreenWindowRecControlViewModel()
        {
            LockWindowCommand = new RelayCommand(LockWindowCommandImp);
            SetAudioInputCommand = new RelayCommand<object>(param => SetAudioInputCommandImp(param));
            SetAudioOptionsCommand = new RelayCommand(SetAudioOptionsCommandImp);

            // These assignments run before this object subscribes to its own PropertyChanged, so
            // loading the stored size does not move the selected region.
            RegionWidth = UIRecOptions.RegionWidth;
            RegionHeight = UIRecOptions.RegionHeight;

            UIRecOptions.PropertyChanged += OnUIRecOptionsChanged;
            this.PropertyChanged += OnPropertyChanged;

            // If the record model is not ready yet, audio state is refreshed later through
            // InitializeDone, which sets NeedUpdateAudio.
            if (RecordModel.IsInitialized)
            {
                NeedUpdateAudio = true;
            }
            else
            {
                RecordModel.InitializeDone += OnRecordModelInitializeDone;
            }
        }

        /// <summary>
        /// Translates changes on the shared options into this model's bindings and side effects.
        /// Property names not listed here are ignored.
        /// </summary>
        private void OnUIRecOptionsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                // These names are re-raised from this model under the same name.
                case nameof(UIRecOptions.RegionMode):
                case nameof(UIRecOptions.SelectedAudioInput):
                case nameof(UIRecOptions.RecordAudioEnabled):
                case nameof(UIRecOptions.SelectedScreen):
                case nameof(UIRecOptions.CurAudioVolume):
                case nameof(UIRecOptions.SelectedWebcamIndex):
                    {
                        RaisePropertyChanged(e.PropertyName);
                    }
                    break;

                // A new selected region closes the list, copies its size into RegionWidth and
                // RegionHeight, and repositions the main window in Custom or FixedSize mode. The
                // copied values pass the even/clamp rule, and when they equal the stored size
                // OnRegionWidthChanged and OnRegionHeightChanged leave the region untouched.
                case nameof(UIRecOptions.SelectedRegion):
                    {
                        ViewModelLocator.Instance.Main.ListVisibility = Visibility.Collapsed;

                        RegionWidth = UIRecOptions.RegionWidth;
                        RegionHeight = UIRecOptions.RegionHeight;

                        Console.WriteLine($"{RegionWidth} --- {RegionHeight}");

                        if (UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Custom ||
                            UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.FixedSize)
                        {
                            ViewModelLocator.Instance.Main.UpdateMainLocation();
                        }
                    }
                    break;

                case nameof(UIRecOptions.RecDataSize):
                case nameof(UIRecOptions.FreeSpaceSize):
                    // Recomputes the display text whenever either the recorded size or the free
                    // space changes.
                    RecDataSizeShow = RecDataSizeConverter.ConvertDataFreeSpace(UIRecOptions.RecDataSize, UIRecOptions.FreeSpaceSize);
                    break;

                case nameof(UIRecOptions.RecordingCtrlsVisibility):
                    // Controls stay collapsed for interval-screenshot and long-background-GIF
                    // records. With no current record the type is null, both tests fail and the
                    // controls are shown.
                    if (UIRecOptions.RecordingCtrlsVisibility == Visibility.Collapsed)
                    {
                        RecordingCtrlsVisibility = Visibility.Collapsed;
                    }
                    else
                    {
                        var recordV = RecordManager.CurRecord?.RecOptions.RecordType;
                        var intervalRecordV = recordV == Zenvitor.Utils.Record.enumRecType.INTERVAL_SCREENSHOT;
                        var longBackgroundGifRecordV = recordV == Zenvitor.Utils.Record.enumRecType.LONG_BACKGROUND_GIF;
                        RecordingCtrlsVisibility = intervalRecordV || longBackgroundGifRecordV ? Visibility.Collapsed : Visibility.Visible;
                    }
                    // In both branches the audio and webcam bindings are asked to refresh.
                    OnRecordModelInitializeRecording();
                    break;

                case nameof(UIRecOptions.NonRecordingCtrlsVisibility):
                    RaisePropertyChanged(nameof(UIRecOptions.NonRecordingCtrlsVisibility));
                    break;
            }
        }

        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(RegionWidth):
                    {
                        OnRegionWidthChanged();
                    }
                    break;

                case nameof(RegionHeight):
                    {
                        OnRegionHeightChanged();
                    }
                    break;
            }
        }

        /// <summary>
        /// Resizes the selected region horizontally around its current centre: with Left 100, Width
        /// 800 and a new width of 600, X becomes 100 + (800 - 600) / 2 = 200. The result is then
        /// pushed back inside the combined screen bounds, checking the left edge first and
        /// otherwise the right. Nothing happens while a fixed size is being applied or when the
        /// value already equals the stored region width.
        /// </summary>
        private void OnRegionWidthChanged()
        {
            if (RegionWidth != UIRecOptions.RegionWidth && !UIRecOptions.SettingFixedSize)
            {
                var fullScreenRect = ScreenHelper.GetAllScreenBounds();
                var curRegionRect = UIRecOptions.SelectedRegion;

                curRegionRect.X = curRegionRect.Left + (curRegionRect.Width - RegionWidth) / 2;
                curRegionRect.Width = RegionWidth;

                if (curRegionRect.X < fullScreenRect.Left)
                {
                    curRegionRect.X = fullScreenRect.Left;
                }
                else if (curRegionRect.Right > fullScreenRect.Right)
                {
                    curRegionRect.X = fullScreenRect.Right - curRegionRect.Width;
                }

                UIRecOptions.SelectedRegion = curRegionRect;
            }
        }

        /// <summary>
        /// Applies the same centring and clamping as OnRegionWidthChanged, here to Y and Height
        /// against the top and bottom of the combined screen bounds.
        /// </summary>
        private void OnRegionHeightChanged()
        {
            if (RegionHeight != UIRecOptions.RegionHeight && !UIRecOptions.SettingFixedSize)
            {
                var fullScreenRect = ScreenHelper.GetAllScreenBounds();
                var curRegionRect = UIRecOptions.SelectedRegion;

                curRegionRect.Y = curRegionRect.Top + (curRegionRect.Height - RegionHeight) / 2;
                curRegionRect.Height = RegionHeight;

                if (curRegionRect.Y < fullScreenRect.Top)
                {
                    curRegionRect.Y = fullScreenRect.Top;
                }
                else if (curRegionRect.Bottom > fullScreenRect.Bottom)
                {
                    curRegionRect.Y = fullScreenRect.Bottom - curRegionRect.Height;
                }

                UIRecOptions.SelectedRegion = curRegionRect;
            }
        }

        /// <summary>
        /// Runs when RecordModel finishes initializing after this model was built. It flags audio
        /// as ready and notifies the audio and webcam bindings.
        /// </summary>
        private void OnRecordModelInitializeDone()
        {
            NeedUpdateAudio = true;
            RaisePropertyChanged(nameof(NeedUpdateAudio));
            RaisePropertyChanged("NeedUpdateWebcam");
        }

        private void OnRecordModelInitializeRecording()
        {
            RaisePropertyChanged(nameof(NeedUpdateAudio));
            RaisePropertyChanged(nameof(UIRecOptions.SelectedWebcamIndex));
        }

        /// <summary>
        /// The schedule task notifier may call this off the UI thread, so all updates are queued to
        /// the WPF dispatcher without waiting. No task gives status 0, a running task status 3 and
        /// a positive countdown status 2. A pending task with a countdown of zero or less matches
        /// none of the three branches and keeps the previous status and text.
        /// </summary>
        public void OnScheduleTaskNotify(bool hasTask, int countDown, string taskName, bool running)
        {
            System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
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
                // When any task exists, the title line shows a short remaining time built from the
                // countdown stored above, and OFF otherwise.
                if (hasTask)
                {
                    ScheduleTaskStr1 = $"{Localization.Localization.Get("TaskTitle")} ({GetTaskRestTime(ScheduleTaskCountDown)})  ";
                    IsScheduleTaskTextLight = true;
                }
                else
                {
                    ScheduleTaskStr1 = $"{Localization.Localization.Get("TaskTitle")} ({Localization.Localization.Get("OFF")})  ";
                    IsScheduleTaskTextLight = false;
                }
            }));
        }
        /// <summary>
        /// Turns a second count into a short, rounded-up label built from the first three
        /// colon-separated parts of the formatted time, suffixed d, h and min. The first non-zero
        /// part wins and is increased by one, so parts 0, 5 and 30 give "6h". An hour part of 23
        /// becomes "1d" and a minute part of 59 becomes "1h". When all three parts are zero the raw
        /// seconds are shown, such as "45s". A part that is reached but missing or not a number
        /// ends in the catch, which returns an empty string.
        /// </summary>
        private string GetTaskRestTime(int countDown)
        {
            var formattedTime = TimeHelper.SecondToFormattedTimeAddDay(countDown);
            var timeParts = formattedTime.Split(':');
            try
            {
                if (timeParts != null)
                {
                    if (int.Parse(timeParts[0]) != 0)
                    {
                        return (int.Parse(timeParts[0]) + 1).ToString() + "d";
                    }
                    else if (int.Parse(timeParts[1]) != 0)
                    {
                        string restTime;
                        if (int.Parse(timeParts[1]) != 23)
                        {
                            restTime = (int.Parse(timeParts[1]) + 1).ToString() + "h";
                        }
                        else
                        {
                            restTime = "1d";
                        }
                        return restTime;
                    }
                    else if (int.Parse(timeParts[2]) != 0)
                    {
                        string restTime;
                        if (int.Parse(timeParts[2]) != 59)
                        {
                            restTime = (int.Parse(timeParts[2]) + 1).ToString() + "min";
                        }
                        else
                        {
                            restTime = "1h";
                        }
                        return restTime;
                    }
                    else
                    {
                        return countDown.ToString() + "s";
                    }
                }
                return "0s";
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Rounds toward zero to an even number, then clamps. With max 1920 and min 100, 1921
        /// becomes 1920, while 51 becomes 50 and is then raised to 100.
        /// </summary>
        private int CheckWidthHeightValue(int value, int maxValue, int minValue)
        {
            value = 2 * (value / 2);

            if (value > maxValue)
            {
                return maxValue;
            }

            if (value < minValue)
            {
                return minValue;
            }

            return value;
        }

        /// <summary>
        /// Records the lock click, then opens one of two window-picking dialogs depending on
        /// AppSettings.IsNoLongerPrompt.
        /// </summary>
        private void LockWindowCommandImp()
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.area_drop, "lock");
            if (AppSettings.IsNoLongerPrompt)
            {
                ApplicationWindowHelper.Show(ViewModelLocator.Instance.Main, new ApplicationViewModel());
            }
            else
            {
                SelectWindowDialogHelper.Show(ViewModelLocator.Instance.Main, new SelectWindowDialogViewModel());
            }
        }

        /// <summary>
        /// Hides the main window while the user picks a window on screen. BeginSelectWindow is
        /// raised first and EndSelectWindow on every exit path, so listeners always see a matched
        /// pair.
        /// </summary>
        public void LockWindow()
        {
            var rec = ViewModelLocator.Instance.Main;

            rec.ListVisibility = Visibility.Collapsed;

            var oldVisibility = ViewModelLocator.Instance.Main.WindowVisibility;

            ViewModelLocator.Instance.Main.WindowVisibility = Visibility.Hidden;
            ViewModelLocator.Instance.Main.WindowState = WindowState.Normal;
            UIRecOptions.RaiseEvent("BeginSelectWindow");

            // The argument is 10 when RecHideUI is set and 0 otherwise.
            var targetWnd = Zenvitor.Utils.ScreenshotLight.Screenshot.SelectWidow(AppSettings.RecHideUI ? 10 : 0);

            // A zero handle or an empty window rectangle cancels the selection: the previous
            // visibility is restored and no option is changed.
            if (targetWnd == IntPtr.Zero)
            {
                ViewModelLocator.Instance.Main.WindowVisibility = oldVisibility;
                UIRecOptions.RaiseEvent("EndSelectWindow");
                return;
            }

            var wndRect = WindowHelper.GetWindowRect(targetWnd);

            if (wndRect.Width <= 0 || wndRect.Height <= 0)
            {
                ViewModelLocator.Instance.Main.WindowVisibility = oldVisibility;
                UIRecOptions.RaiseEvent("EndSelectWindow");
                return;
            }

            UIRecOptions.GameModeOn = false;
            UIRecOptions.RecordRegionEnabled = true;
            ViewModelLocator.Instance.Main.WindowVisibility = oldVisibility;

            // SelectedRegion is assigned before RegionMode, so the SelectedRegion handler still
            // sees the previous mode. The main window location is therefore updated explicitly
            // below.
            UIRecOptions.SelectedWindow = targetWnd;
            UIRecOptions.SelectedRegion = wndRect;
            UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Window;
            UIRecOptions.RaiseEvent("EndSelectWindow");

            ViewModelLocator.Instance.Main.UpdateMainLocation();
            UIRecOptions.LockSizeRatio = false;
            rec.RecRegin.UpdateVisible();
        }

        /// <summary>
        /// Only strings listed in RecordModel.AudioInputs are accepted. Choosing "None" turns audio
        /// off but keeps the previously selected input and description.
        /// </summary>
        private void SetAudioInputCommandImp(object param)
        {
            if (param is not string s)
            {
                return;
            }

            if (!RecordModel.AudioInputs.Contains(s))
            {
                return;
            }

            bool enable = true;

            // Each of the three real inputs is reported to behavior tracking. An accepted name
            // outside these four cases leaves audio enabled and is not reported.
            switch (s)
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
                    enable = false;
                    break;
            }

            // Compared before RecordAudioEnabled changes; the method below runs after, so it reads
            // the new value.
            bool audioEnabledChanged = enable != UIRecOptions.RecordAudioEnabled;

            if (s != "None")
            {
                UIRecOptions.SelectedAudioInput = s;
                AudioDescription = Localization.Localization.Get(s);
            }

            UIRecOptions.RecordAudioEnabled = enable;

            if (audioEnabledChanged)
            {
                SubmitAudioEnabledBehavior();
            }
        }

        /// <summary>
        /// Turns on all three level-record flags before opening the volume dialog for the selected
        /// input.
        /// </summary>
        private void SetAudioOptionsCommandImp()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_sound_option_mainpanel", 1);
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "options");
            UIRecOptions.SystemAudioLevelRecord = true;
            UIRecOptions.MicrophoneLevelRecord = true;
            UIRecOptions.VolumeLevelRecord = true;
            VolumeSettingDialogHelper.Show(ViewModelLocator.Instance.Main, RecordModel.ConvertAudioInput(UIRecOptions.SelectedAudioInput));
        }

        /// <summary>
        /// Runs only when the enabled state actually changes. During a recording it switches the
        /// live sound source to "None" or to the selected input. When idle it only reports the
        /// click and the new on or off state.
        /// </summary>
        private void SubmitAudioEnabledBehavior()
        {
            if (!UIRecOptions.Instance.RecordAudioEnabled)
            {
                if (RecordManager.IsRecording)
                {
                    RecordManager.SetRecordingSoundBehavior("None");
                }
            }

            if (UIRecOptions.Instance.RecordAudioEnabled)
            {
                if (RecordManager.IsRecording)
                {
                    RecordManager.SetRecordingSoundBehavior(UIRecOptions.SelectedAudioInput);
                }
            }

            if (!RecordManager.IsRecording)
            {
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "sound");
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound, UIRecOptions.Instance.RecordAudioEnabled ? "on" : "off");
            }
        }
    }
}
