/*
 * View model for the main recording control panel. It exposes region, audio, webcam and
 * scheduled-task state for binding, and turns user commands into changes on the shared
 * UIRecOptions singleton. Commands built in the constructor call private ...Imp methods. These set
 * the region mode, SelectedRegion, audio input or webcam fields on UIRecOptions, then ask the main
 * window view model to move its window or redraw its region overlay. UIRecOptions.PropertyChanged
 * is relayed back into this view model's bindings. Changes to this view model's own
 * RegionWidth/RegionHeight rebuild SelectedRegion around the same centre, kept inside the combined
 * bounds of all screens. Scheduled-task notices arrive through OnScheduleTaskNotify and are posted
 * to the UI dispatcher before any bound property is touched.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Converters;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.Utils.Record;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using Point = System.Drawing.Point;
using Size = System.Drawing.Size;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// Holds little state of its own: apart from display strings and the two region dimensions,
    /// every read and write goes to UIRecOptions, RecordModel, AppSettings or the main window view
    /// model reached through ViewModelLocator.
    /// </summary>
    internal class ScreenRecControlViewModel : ViewModelBase, IScheduleTaskNotifyObserver
    {
        /// <summary>
        /// Written only through the RegionWidth setter, so it holds the value after
        /// CheckWidthHeightValue has rounded it down to even and clamped it to the min/max region
        /// width.
        /// </summary>
        private int regionWidth;

        private int regionHeight;
        /// <summary>
        /// Each access returns the same shared instance, so any change made here is seen by every
        /// other consumer of UIRecOptions.
        /// </summary>
        public UIRecOptions UIRecOptions => UIRecOptions.Instance;

        /// <summary>
        /// Rebuilt on every get from the history list, so the menu reflects the current screen
        /// layout. At most three entries are kept, in history order, each labelled "WIDTHxHEIGHT",
        /// for example "1280x720" for a 1280 by 720 rectangle.
        /// </summary>
        public DrawingRectangleInfo[] HistoryRegionRectangles
        {
            get
            {
                System.Drawing.Size allScreenSize = ScreenHelper.GetAllScreenBounds().Size;
                var list = new List<DrawingRectangleInfo>();

                // HistoryAreaList passes UIRecOptions.HistoryRegionList straight through and may
                // be null, in which case an empty array is returned.
                if (HistoryAreaList != null)
                {
                    foreach (var item in HistoryAreaList)
                    {
                        // Skips rectangles whose four fields add up to zero, as an empty rectangle
                        // does. Also skips any wider or taller than the combined bounds of all
                        // screens, so entries saved on a larger screen setup are hidden.
                        if (item.Left + item.Top + item.Width + item.Height != 0 && item.Width <= allScreenSize.Width && item.Height <= allScreenSize.Height)
                        {
                            var info = new DrawingRectangleInfo(item.Width.ToString() + "x" + item.Height.ToString(), item);
                            list.Add(info);
                            // Stops at three accepted entries; rejected items do not count towards
                            // the limit.
                            if (list.Count >= 3)
                            {
                                break;
                            }
                        }
                    }
                }
                return list.ToArray();
            }
        }

        public Rectangle[] HistoryAreaList => UIRecOptions.HistoryRegionList;

        /// <summary>
        /// Picks, in list order, the first six entries of SizeInfo.KnowSizes that fit within the
        /// combined screen size in both dimensions; larger presets are left out.
        /// </summary>
        public SizeInfo[] FixedRegionSizes
        {
            get
            {
                Size allScreenSize = ScreenHelper.GetAllScreenBounds().Size;
                var list = new List<SizeInfo>();

                foreach (var item in SizeInfo.KnowSizes)
                {
                    if (item.Size.Width <= allScreenSize.Width && item.Size.Height <= allScreenSize.Height)
                    {
                        list.Add(item);
                        if (list.Count >= 6)
                        {
                            break;
                        }
                    }
                }
                return list.ToArray();
            }
        }

        /// <summary>
        /// Set to true once RecordModel has finished initializing, either in the constructor or in
        /// OnRecordModelInitializeDone; nothing in this class sets it back to false.
        /// </summary>
        public bool NeedUpdateAudio { get; private set; }

        public bool NeedUpdateWebcam { get; private set; }

        public bool CanRecordMicrophone => RecordModel.HasAudioRecordingDevice;

        /// <summary>
        /// Recording both sources needs a playback device and a recording device at the same time.
        /// </summary>
        public bool CanRecordBoth => RecordModel.HasAudioPlaybackDevice && RecordModel.HasAudioRecordingDevice;

        public bool CanRecordSystem => RecordModel.HasAudioPlaybackDevice;

        /// <summary>
        /// Every value written here is normalized by CheckWidthHeightValue first. When the stored
        /// value actually changes, OnPropertyChanged calls OnRegionWidthChanged, which resizes
        /// SelectedRegion to match.
        /// </summary>
        public int RegionWidth
        {
            get => regionWidth;
            set => Set(ref regionWidth, CheckWidthHeightValue(value, UIRecOptions.MaxRegionWidth, UIRecOptions.MinRegionWidth));
        }

        /// <summary>
        /// Same rules as RegionWidth, using the height limits, and ending in OnRegionHeightChanged.
        /// </summary>
        public int RegionHeight
        {
            get => regionHeight;
            set => Set(ref regionHeight, CheckWidthHeightValue(value, UIRecOptions.MaxRegionHeight, UIRecOptions.MinRegionHeight));
        }

        /// <summary>
        /// Localized label for the selected audio input. SetAudioInputCommandImp leaves it
        /// unchanged when "None" is chosen, so it keeps showing the last real source.
        /// </summary>
        public string AudioDescription
        {
            get => audioDescription;
            set => Set("AudioDescription", ref audioDescription, value);
        }

        public string BeginRecTip
        {
            get => beginRecTip;
            set => Set("BeginRecTip", ref beginRecTip, value);
        }

        /// <summary>
        /// Numeric state set by OnScheduleTaskNotify: 0 means no task, 3 means a task is running
        /// and 2 means counting down to the next task.
        /// </summary>
        public int ScheduleTaskStatus
        {
            get => scheduleTaskStatus;
            set => Set("ScheduleTaskStatus", ref scheduleTaskStatus, value);
        }

        public int ScheduleTaskCountDown
        {
            get => scheduleTaskCountDown;
            set => Set("ScheduleTaskCountDown", ref scheduleTaskCountDown, value);
        }

        /// <summary>
        /// ScheduleTaskStr carries the detailed status sentence. ScheduleTaskStr1 carries the short
        /// title with either the remaining time or the localized "OFF" text.
        /// </summary>
        public string ScheduleTaskStr
        {
            get => scheduleTaskStr;
            set => Set("ScheduleTaskStr", ref scheduleTaskStr, value);
        }

        public string ScheduleTaskStr1
        {
            get => scheduleTaskStr1;
            set => Set("ScheduleTaskStr1", ref scheduleTaskStr1, value);
        }

        public bool IsScheduleTaskTextLight
        {
            get => isScheduleTaskTextLight;
            set => Set("IsScheduleTaskTextLight", ref isScheduleTaskTextLight, value);
        }

        /// <summary>
        /// Combined recorded-size and free-space text, rebuilt by RecDataSizeConverter whenever
        /// either value changes on UIRecOptions.
        /// </summary>
        public string RecDataSizeShow
        {
            get => recDataSizeShow;
            set => Set("RecDataSizeShow", ref recDataSizeShow, value);
        }

        public bool WebcamUseEducate
        {
            get => webcamUseEducate;
            set => Set("WebcamUseEducate", ref webcamUseEducate, value);
        }

        /// <summary>
        /// The teaching-mode webcam option is offered only when AppSettings reports Windows 10.
        /// </summary>
        public bool SupportWebcamUseEducate => AppSettings.IsWin10;

        /// <summary>
        /// Follows UIRecOptions.RecordingCtrlsVisibility but stays collapsed during GIF and
        /// region-screenshot recordings; see the RecordingCtrlsVisibility case in
        /// OnUIRecOptionsChanged.
        /// </summary>
        public Visibility RecordingCtrlsVisibility
        {
            get => recordingCtrlsVisibility;
            set => Set("RecordingCtrlsVisibility", ref recordingCtrlsVisibility, value);
        }

        /// <summary>
        /// Starts with an empty handler, so it can be invoked without a null check even when nobody
        /// has subscribed.
        /// </summary>
        public event Action HistoryMenuItemChanged = () => { };

        public ICommand BackPressCommand { get; private set; }

        public ICommand SetRegionRectangleCommand { get; private set; }

        public ICommand SetFullscreenCommand { get; private set; }

        public ICommand MoreScreenRecordCommand { get; private set; }

        public ICommand SetFixedSizeCommand { get; private set; }

        public ICommand CustomRegionCommand { get; private set; }

        public ICommand LockWindowCommand { get; private set; }

        public ICommand SelectWebcamCommand { get; private set; }

        public ICommand SelectRegionCommand { get; private set; }

        public ICommand SetAudioInputCommand { get; private set; }

        public ICommand SetAudioOptionsCommand { get; private set; }

        public ICommand WebcamSetCommand { get; private set; }

        public ICommand RectMoveCommand { get; private set; }

        public ICommand WebcamSetEducateModeCommand { get; private set; }

        private log4net.ILog log = log4net.LogManager.GetLogger(typeof(ScreenRecControlViewModel));

        /// <summary>
        /// Starts as the localized "System" label, matching the default audio source text before
        /// any input is chosen.
        /// </summary>
        public string audioDescription = Localization.Localization.Get("System");

        private string beginRecTip = "";

        private string scheduleTaskStr = "";

        private string scheduleTaskStr1 = "";

        private int scheduleTaskStatus;

        private int scheduleTaskCountDown;

        private bool isScheduleTaskTextLight;

        /// <summary>
        /// Shows "-" until UIRecOptions first reports RecDataSize or FreeSpaceSize.
        /// </summary>
        private string recDataSizeShow = "-";

        /// <summary>
        /// Starts from the stored setting; AppSettings_PropertyChanged keeps it in step when the
        /// setting is changed elsewhere.
        /// </summary>
        private bool webcamUseEducate = AppSettings.IsUsingEducateMode;

        private Visibility recordingCtrlsVisibility = Visibility.Collapsed;

        /// <summary>
        /// Builds each command around a private ...Imp method, seeds the region size from
        /// UIRecOptions, and subscribes to UIRecOptions, this object and AppSettings change
        /// notifications.
        /// </summary>
        public ScreenRecControlViewModel()
        {
            this.BackPressCommand = new RelayCommand<object>((param) =>
            {
                this.BackPressCommandImp(param);
            }, false);
            this.SetRegionRectangleCommand = new RelayCommand<object>((param) =>
            {
                this.SetRegionRectangleCommandImp(param);
            }, false);
            this.SetFullscreenCommand = new RelayCommand<object>((param) =>
            {
                this.SetFullscreenCommandImp(param);
            }, false);
            this.SetFixedSizeCommand = new RelayCommand<object>((param) =>
            {
                this.SetFixedSizeCommandImp(param);
            }, false);
            this.CustomRegionCommand = new RelayCommand(new Action(this.CustomRegionCommandImp), false);
            this.LockWindowCommand = new RelayCommand(new Action(this.LockWindowCommandImp), false);
            this.SelectWebcamCommand = new RelayCommand<object>(param =>
            {
                this.SelectWebcamCommandImp(param);
            }, false);
            this.SelectRegionCommand = new RelayCommand(new Action(this.SelectRegionCommandImp), false);
            this.SetAudioInputCommand = new RelayCommand<object>((param) =>
            {
                this.SetAudioInputCommandImp(param);
            }, false);
            this.SetAudioOptionsCommand = new RelayCommand(new Action(this.SetAudioOptionsCommandImp), false);
            this.WebcamSetCommand = new RelayCommand(new Action(this.WebcamSettingCommandImp), false);
            this.WebcamSetEducateModeCommand = new RelayCommand(new Action(this.WebcamSetEducateModeCommandImp), false);
            this.RectMoveCommand = new RelayCommand<string>((string param) =>
            {
                this.RectMoveCommandImpl(param);
            }, false);
            this.MoreScreenRecordCommand = new RelayCommand(new Action(this.MoreScreenRecordCommandImp), false);

            // These run before OnPropertyChanged is subscribed two lines below, so seeding the
            // size does not move or resize SelectedRegion. Because the values pass through
            // CheckWidthHeightValue, an odd stored width such as 1281 is held here as 1280.
            this.RegionWidth = this.UIRecOptions.RegionWidth;
            this.RegionHeight = this.UIRecOptions.RegionHeight;
            this.UIRecOptions.PropertyChanged += this.OnUIRecOptionsChanged;
            this.PropertyChanged += this.OnPropertyChanged;
            AppSettings.PropertyChanged += this.AppSettings_PropertyChanged;
            // If the record model is already initialized, the flags are set now. Otherwise they
            // are set and raised from InitializeDone.
            if (RecordModel.IsInitialized)
            {
                NeedUpdateAudio = NeedUpdateWebcam = true;
            }
            else
            {
                RecordModel.InitializeDone += OnRecordModelInitializeDone;
            }
        }

        /// <summary>
        /// Relays UIRecOptions changes into this view model. The main job is keeping
        /// RegionWidth/RegionHeight and the display-only properties in step with the shared
        /// options.
        /// </summary>
        private void OnUIRecOptionsChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                // A new region closes the history drop-down and copies its size into
                // RegionWidth/RegionHeight. If the normalized size differs from UIRecOptions'
                // value, for example an odd width, OnRegionWidthChanged writes a resized region
                // back and this case runs again.
                case "SelectedRegion":
                    {
                        ViewModelLocator.Instance.Main.ListVisibility = Visibility.Collapsed;
                        this.RegionWidth = UIRecOptions.RegionWidth;
                        this.RegionHeight = UIRecOptions.RegionHeight;

                        // The main window is moved only for Custom and FixedSize modes; Fullscreen
                        // and Window selections reposition it through their own command paths.
                        if (UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Custom ||
                            UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.FixedSize)
                        {
                            ViewModelLocator.Instance.Main.UpdateMainLocation();
                        }
                    }
                    break;
                // Re-raised under the same names on this view model, so bindings that target this
                // object refresh when the shared option changes.
                case "RegionMode":
                case "SelectedAudioInput":
                case "RecordAudioEnabled":
                case "SelectedScreen":
                case "CurAudioVolume":
                case "SelectedWebcamIndex":
                    {
                        this.RaisePropertyChanged(e.PropertyName);
                    }
                    break;
                case "RecDataSize":
                case "FreeSpaceSize":
                    {
                        RecDataSizeShow = RecDataSizeConverter.ConvertDataFreeSpace(UIRecOptions.RecDataSize, UIRecOptions.FreeSpaceSize);
                        break;
                    }
                // The ?. operators make both checks false when no recording exists, which leaves
                // the controls visible. Either way, the webcam and audio notifications are then
                // re-raised.
                case "RecordingCtrlsVisibility":
                    {
                        if (UIRecOptions.RecordingCtrlsVisibility == Visibility.Collapsed)
                            RecordingCtrlsVisibility = Visibility.Collapsed;
                        else
                        {
                            bool isGifRec = RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.Gif;
                            bool isRegScreenShot = RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.RegionScreenshot;
                            RecordingCtrlsVisibility = isGifRec || isRegScreenShot ? Visibility.Collapsed : Visibility.Visible;
                        }
                        OnRecordModelInitializeRecording();
                        break;
                    }
                case "NonRecordingCtrlsVisibility":
                    {
                        this.RaisePropertyChanged("NonRecordingCtrlsVisibility");
                        break;
                    }
            }
        }

        /// <summary>
        /// MvvmLight's Set raises PropertyChanged only when the value really changes, so writing
        /// the same width again does not move the region.
        /// </summary>
        private void OnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "RegionWidth":
                    this.OnRegionWidthChanged();
                    break;
                case "RegionHeight":
                    this.OnRegionHeightChanged();
                    break;
            }
        }

        /// <summary>
        /// Keeps the menu check mark in step when the teaching-mode setting is changed elsewhere.
        /// When WebcamSetEducateModeCommandImp has already set the same value, Set raises nothing.
        /// </summary>
        private void AppSettings_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "IsUsingEducateMode")
            {
                WebcamUseEducate = AppSettings.IsUsingEducateMode;
            }
        }

        /// <summary>
        /// Resizes SelectedRegion to the new width around its old horizontal centre. It does
        /// nothing while SettingFixedSize is on, because SetFixedSizeCommandImp then sets both axes
        /// in one write. It also does nothing when the widths already match.
        /// </summary>
        private void OnRegionWidthChanged()
        {
            if (this.RegionWidth != this.UIRecOptions.RegionWidth && !this.UIRecOptions.SettingFixedSize)
            {
                System.Drawing.Rectangle allScreenBounds = ScreenHelper.GetAllScreenBounds();
                System.Drawing.Rectangle selectedRegion = this.UIRecOptions.SelectedRegion;

                // Example: X=100, Width=800 and a new width of 600 give X = 100 + (800-600)/2 =
                // 200, so the centre stays at 500.
                selectedRegion.X = selectedRegion.Left + (selectedRegion.Width - this.RegionWidth) / 2;
                selectedRegion.Width = this.RegionWidth;

                // Only shifts the region, never shrinks it. If the left edge falls before the
                // screens' left bound it snaps to that bound; otherwise a right edge past the
                // bound is pulled back by the overflow.
                if (selectedRegion.X < allScreenBounds.Left)
                {
                    selectedRegion.X = allScreenBounds.Left;
                }
                else if (selectedRegion.Right > allScreenBounds.Right)
                {
                    selectedRegion.X = allScreenBounds.Right - selectedRegion.Width;
                }
                UIRecOptions.SelectedRegion = selectedRegion;
            }
        }

        /// <summary>
        /// Vertical counterpart of OnRegionWidthChanged, with the same skip conditions.
        /// </summary>
        private void OnRegionHeightChanged()
        {
            if (this.RegionHeight != this.UIRecOptions.RegionHeight && !this.UIRecOptions.SettingFixedSize)
            {
                System.Drawing.Rectangle allScreenBounds = ScreenHelper.GetAllScreenBounds();
                System.Drawing.Rectangle selectedRegion = this.UIRecOptions.SelectedRegion;

                // Example: Y=50, Height=400 and a new height of 600 give Y = 50 + (400-600)/2 =
                // -50; with the screens' top at 0 the next check moves Y to 0.
                selectedRegion.Y = selectedRegion.Top + (selectedRegion.Height - this.RegionHeight) / 2;
                selectedRegion.Height = RegionHeight;

                if (selectedRegion.Y < allScreenBounds.Top)
                {
                    selectedRegion.Y = allScreenBounds.Top;
                }
                else if (selectedRegion.Bottom > allScreenBounds.Bottom)
                {
                    selectedRegion.Y = allScreenBounds.Bottom - selectedRegion.Height;
                }
                UIRecOptions.SelectedRegion = selectedRegion;
            }
        }
        /// <summary>
        /// Runs when RecordModel finishes initializing after this view model was built. Unlike the
        /// constructor path, it raises both notifications so existing bindings see the flags turn
        /// true.
        /// </summary>
        private void OnRecordModelInitializeDone()
        {
            NeedUpdateAudio = NeedUpdateWebcam = true;
            RaisePropertyChanged("NeedUpdateAudio");
            RaisePropertyChanged("NeedUpdateWebcam");
        }

        /// <summary>
        /// Raises change notices without changing any value, so bindings that read audio state or
        /// the selected webcam re-read them when recording controls appear or hide.
        /// </summary>
        private void OnRecordModelInitializeRecording()
        {
            RaisePropertyChanged("NeedUpdateAudio");
            RaisePropertyChanged("SelectedWebcamIndex");
        }

        /// <summary>
        /// May be called off the UI thread, so all property updates are queued with BeginInvoke and
        /// run later on the dispatcher. If a task exists but is neither running nor counting down,
        /// status, text and countdown keep their previous values.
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
                    // A running task wins over any countdown; the countdown is zeroed, so the
                    // title below reports the rest time of 0 seconds.
                    ScheduleTaskStatus = 3;
                    ScheduleTaskStr = Localization.Localization.Get("TaskRunning").Replace("[#name#]", taskName);
                    ScheduleTaskCountDown = 0;
                }
                else if (countDown > 0)
                {
                    // The "[#time#]" placeholder is replaced with the formatted countdown. The raw
                    // seconds are kept in ScheduleTaskCountDown for the title line.
                    ScheduleTaskStatus = 2;
                    ScheduleTaskStr = Localization.Localization.Get("TaskClosestTaskCountdown").Replace("[#time#]", TimeHelper.SecondToFormattedTime(countDown));
                    ScheduleTaskCountDown = countDown;
                }

                // Reads ScheduleTaskCountDown after the branches above, so it uses the value just
                // set, or the previous one when no branch matched.
                if (hasTask)
                {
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
        /// Turns a number of seconds into a short "rest time" label. It reads the first three
        /// colon-separated fields of the formatted time as days, hours and minutes, matching the
        /// suffixes it returns.
        /// </summary>
        private string GetTaskRestTime(int countDown)
        {
            var time = TimeHelper.SecondToFormattedTimeAddDay(countDown).Split(':');
            try
            {
                if (time == null)
                {
                    return "0s";
                }
                // Each non-zero unit is rounded up to the next whole unit: a days field of 2 gives
                // "3d", and an hours field of 5 gives "6h".
                if (int.Parse(time[0]) != 0)
                {
                    return (int.Parse(time[0]) + 1).ToString() + "d";
                }
                if (int.Parse(time[1]) != 0)
                {
                    // An hours field of 23 would round up to 24h, so "1d" is returned instead.
                    if (int.Parse(time[1]) != 23)
                    {
                        return (int.Parse(time[1]) + 1).ToString() + "h";
                    }
                    else
                    {
                        return "1d";
                    }
                }
                if (int.Parse(time[2]) != 0)
                {
                    // Likewise 59 minutes rounds up to "1h"; a minutes field of 10 gives "11min".
                    if (int.Parse(time[2]) != 59)
                    {
                        return (int.Parse(time[2]) + 1).ToString() + "min";
                    }
                    else
                    {
                        return "1h";
                    }
                }
                else
                {
                    // Under a minute, the raw seconds are shown, for example "45s".
                    return countDown.ToString() + "s";
                }

            }
            catch
            {
                // A parse failure or a formatted string with fewer than three fields lands here,
                // and an empty label is returned.
                return "";
            }
        }

        /// <summary>
        /// Toggles a history menu item's rectangle in UIRecOptions.BackPressRegionList. The param
        /// is expected to be a MenuItemEx whose Tag is a DrawingRectangleInfo. Nothing changes
        /// while IsBackTempCheck is set.
        /// </summary>
        private void BackPressCommandImp(object param)
        {
            MenuItemEx menuItemEx = param as MenuItemEx;
            // A checked item is removed and unchecked; an unchecked item gets its icon and is
            // added. Each click therefore flips membership once.
            if (menuItemEx.IsBackCheck && !menuItemEx.IsBackTempCheck)
            {
                this.UIRecOptions.BackPressRegionList.Remove((menuItemEx.Tag as DrawingRectangleInfo).DrawingRectangle);
                menuItemEx.IsBackCheck = false;
            }
            else if (!menuItemEx.IsBackCheck && !menuItemEx.IsBackTempCheck)
            {
                menuItemEx.HasBackIcon = true;
                menuItemEx.IsBackCheck = true;
                this.UIRecOptions.BackPressRegionList.Add((menuItemEx.Tag as DrawingRectangleInfo).DrawingRectangle);
            }
        }

        /// <summary>
        /// Applies a rectangle picked from the history menu. The param is either a
        /// DrawingRectangleInfo or a rectangle string parsed by RectangleHelper.
        /// </summary>
        private void SetRegionRectangleCommandImp(object param)
        {
            Models.UIRecOptions.Instance.IsUseHistoryRegion = true;
            MainWindowViewModel mainWindow = ViewModelLocator.Instance.Main;
            mainWindow.ListVisibility = Visibility.Collapsed;
            Size allScreenSize = ScreenHelper.GetAllScreenBounds().Size;
            Rectangle drawingRectangle = param is DrawingRectangleInfo ? (param as DrawingRectangleInfo).DrawingRectangle : RectangleHelper.RectangleFromString(param as string);
            // Treated as no selection only when all four values are zero or negative.
            if (drawingRectangle.Left <= 0 && drawingRectangle.Top <= 0 && drawingRectangle.Width <= 0 && drawingRectangle.Height <= 0)
            {
                return;
            }
            UIRecOptions.GameModeOn = false;
            // Picking the current region again just makes the overlay flicker and reopens the
            // floating dialog, with no mode change.
            if (UIRecOptions.SelectedRegion == drawingRectangle)
            {
                mainWindow.RecRegin.Flicker();
                SelectRegionFloatDialogHelper.Show();
                return;
            }
            // A rectangle at (0,0) with the full combined screen size switches to Fullscreen mode.
            // Anything else becomes a Custom region moved inside the screen bounds.
            if (drawingRectangle.Left == 0 && drawingRectangle.Top == 0 && drawingRectangle.Width == allScreenSize.Width && drawingRectangle.Height == allScreenSize.Height)
            {
                UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Fullscreen;
            }
            else
            {
                UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Custom;
                this.SetSelectedRegionFromRectangle(drawingRectangle);
                SelectRegionFloatDialogHelper.Show();
            }
            // After SelectedRegion has been set, these usually equal the UIRecOptions size, so
            // OnRegionWidthChanged/HeightChanged find nothing to change.
            this.RegionWidth = drawingRectangle.Width;
            this.RegionHeight = drawingRectangle.Height;
            UIRecOptions.RecordRegionEnabled = true;
            ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();
        }

        /// <summary>
        /// Moves a rectangle so it sits inside the combined screen bounds without changing its
        /// size, then stores it as SelectedRegion.
        /// </summary>
        private void SetSelectedRegionFromRectangle(Rectangle drawingRectangle)
        {
            Rectangle allScreenSize = ScreenHelper.GetAllScreenBounds();
            // Example: with bounds 0..1920, X=1500 and Width=600 give Right=2100, so X becomes
            // 1920-600=1320.
            if (drawingRectangle.X < allScreenSize.Left)
            {
                drawingRectangle.X = allScreenSize.Left;
            }
            else if (drawingRectangle.Right > allScreenSize.Right)
            {
                drawingRectangle.X = allScreenSize.Right - drawingRectangle.Width;
            }

            if (drawingRectangle.Y < allScreenSize.Top)
            {
                drawingRectangle.Y = allScreenSize.Top;
            }
            else if (drawingRectangle.Bottom > allScreenSize.Bottom)
            {
                drawingRectangle.Y = allScreenSize.Bottom - drawingRectangle.Height;
            }

            UIRecOptions.SelectedRegion = drawingRectangle;
        }

        /// <summary>
        /// Rounds down to an even number, then clamps to the given range.
        /// </summary>
        private int CheckWidthHeightValue(int value, int maxValue, int minValue)
        {
            // Integer division truncates, so 1281 becomes 1280. With example limits of 100 to
            // 1920, 2001 becomes 2000 and then 1920, while 51 becomes 50 and then 100.
            value = value / 2 * 2;
            if (value <= maxValue)
            {
                if (value >= minValue)
                    return value;
                else
                    return minValue;
            }
            return maxValue;
        }

        /// <summary>
        /// Switches to full-screen capture of one screen. The screen name comes from the param
        /// string, or falls back to the currently selected screen when no string is given.
        /// </summary>
        private void SetFullscreenCommandImp(object param)
        {
            string screenName = param as string ?? UIRecOptions.SelectedScreen;

            MainWindowViewModel mainWindow = ViewModelLocator.Instance.Main;
            mainWindow.ListVisibility = Visibility.Collapsed;
            // Game mode is read before being turned off, so a click made while game mode was on
            // always goes through the full switch below.
            var gameMode = UIRecOptions.GameModeOn;
            UIRecOptions.GameModeOn = false;
            // Already full screen on the same screen: a visible overlay flickers and the "already
            // full screen" tip is shown, while a hidden overlay is just shown again.
            if (UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Fullscreen && UIRecOptions.SelectedScreen == screenName && !gameMode)
            {
                if (mainWindow.RecRegin.Visible)
                {
                    mainWindow.RecRegin.Flicker();
                    ViewModelLocator.Instance.Main.MainRecControl.AlreadyTip = Localization.Localization.Get("AlreadyFullScreenMode");
                    ViewModelLocator.Instance.Main.MainRecControl.AlreadyTipVisibility = Visibility.Visible;
                }
                else
                {
                    mainWindow.RecRegin.UpdateVisible();
                }
                return;
            }

            // The actual switch is done by the UIRecOptions command, which receives the original
            // param (possibly not a string). The main window is then moved and the new region
            // logged.
            UIRecOptions.Instance.SetFullscreenCommand.Execute(param);
            ViewModelLocator.Instance.Main.UpdateMainLocation();
            log.InfoFormat(string.Format("Full Screen Switch Name:{4}, SIze:{0}*{1}*{2}*{3}", UIRecOptions.Instance.SelectedRegion.Left,
                UIRecOptions.Instance.SelectedRegion.Top, UIRecOptions.Instance.SelectedRegion.Width, UIRecOptions.Instance.SelectedRegion.Height, screenName));
            // Invoke is synchronous; on the UI thread it runs the overlay update right away.
            Application.Current.Dispatcher.Invoke(() =>
            {
                mainWindow.RecRegin.UpdateVisible();
            });
        }

        /// <summary>
        /// Applies a preset or typed size. The param is a SizeInfo, or text parsed by SizeHelper,
        /// and non-positive sizes are ignored.
        /// </summary>
        private void SetFixedSizeCommandImp(object param)
        {
            Models.UIRecOptions.Instance.IsUseHistoryRegion = false;
            MainWindowViewModel mainWindow = ViewModelLocator.Instance.Main;
            mainWindow.ListVisibility = Visibility.Collapsed;
            Size size = param is SizeInfo ? (param as SizeInfo).Size : SizeHelper.GetSizeFromText(param as string);
            if (size.Width <= 0 || size.Height <= 0)
            {
                return;
            }
            SetBehaviorStatistics(param);
            UIRecOptions.GameModeOn = false;
            // The requested size is compared before normalization, so a matching region only
            // flickers and the main window is moved.
            if (UIRecOptions.SelectedRegion.Size == size)
            {
                mainWindow.RecRegin.Flicker();
                ViewModelLocator.Instance.Main.UpdateMainLocation();
                return;
            }
            // SettingFixedSize makes OnRegionWidthChanged/HeightChanged skip their own writes
            // while the two sizes are set. SetSelectedRegionFromSize then applies both axes in one
            // SelectedRegion write. The flag must be cleared afterwards, or later width/height
            // edits would stop resizing the region.
            UIRecOptions.SettingFixedSize = true;
            UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.FixedSize;
            // The sizes pass through CheckWidthHeightValue, so a requested width of 1279 is
            // applied as 1278.
            this.RegionWidth = size.Width;
            this.RegionHeight = size.Height;
            this.SetSelectedRegionFromSize();
            UIRecOptions.SettingFixedSize = false;
            UIRecOptions.RecordRegionEnabled = true;
            mainWindow.RecRegin.UpdateVisible();
        }

        private void SetBehaviorStatistics(object param)
        {
            if (param is SizeInfo && (param as SizeInfo).IsScreenSize)
            {
                return;           
            }
            if (!(param is SizeInfo))
            {
                var size = SizeHelper.GetSizeFromText(param as string);
            }
            else
            {
                var size = (param as SizeInfo).Size;
            }
        }

        /// <summary>
        /// Same centring and edge rules as OnRegionWidthChanged followed by OnRegionHeightChanged,
        /// combined into one write of SelectedRegion.
        /// </summary>
        private void SetSelectedRegionFromSize()
        {
            Rectangle allScreenSize = ScreenHelper.GetAllScreenBounds();

            System.Drawing.Rectangle selectedRegion = this.UIRecOptions.SelectedRegion;

            // Example: a 1920x1080 region at (0,0) set to 1280x720 becomes X = 0 + 640/2 = 320 and
            // Y = 0 + 360/2 = 180, keeping the same centre.
            selectedRegion.X = selectedRegion.Left + (selectedRegion.Width - this.RegionWidth) / 2;
            selectedRegion.Width = this.RegionWidth;

            if (selectedRegion.X < allScreenSize.Left)
            {
                selectedRegion.X = allScreenSize.Left;
            }
            else if (selectedRegion.Right > allScreenSize.Right)
            {
                selectedRegion.X = allScreenSize.Right - selectedRegion.Width;
            }

            selectedRegion.Y = selectedRegion.Top + (selectedRegion.Height - this.RegionHeight) / 2;
            selectedRegion.Height = RegionHeight;

            if (selectedRegion.Y < allScreenSize.Top)
            {
                selectedRegion.Y = allScreenSize.Top;
            }
            else if (selectedRegion.Bottom > allScreenSize.Bottom)
            {
                selectedRegion.Y = allScreenSize.Bottom - selectedRegion.Height;
            }

            UIRecOptions.SelectedRegion = selectedRegion;
        }

        /// <summary>
        /// Opens the custom size dialog, pre-filled with the current size. On confirm, width and
        /// height are set one after another, so OnRegionWidthChanged and OnRegionHeightChanged each
        /// write SelectedRegion. The region mode is left as it is.
        /// </summary>
        private void CustomRegionCommandImp()
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.area_drop, "custom");
            Models.UIRecOptions.Instance.IsUseHistoryRegion = false;
            CustomRegionSizeDialogViewModel viewModel = new CustomRegionSizeDialogViewModel(this.RegionWidth, this.RegionHeight);
            if (CustomRegionSizeDialogHelper.Show(ViewModelLocator.Instance.Main, viewModel))
            {
                UIRecOptions.GameModeOn = false;
                this.RegionWidth = viewModel.RegionWidth;
                this.RegionHeight = viewModel.RegionHeight;
            }
        }

        /// <summary>
        /// Records the click, then opens Urls.MoreScreenRecordUrl through CommUtilities.
        /// </summary>
        private void MoreScreenRecordCommandImp()
        {
            BehaviorStatistics.RealTimeSetDataNew("tools_click", "moreScreenRecord2");
            CommUtilities.Native.Utils.OpenPurcheUrl(Urls.MoreScreenRecordUrl);
        }

        /// <summary>
        /// Skips the explanatory dialog and picks a window directly once
        /// AppSettings.IsNoLongerPrompt is set.
        /// </summary>
        private void LockWindowCommandImp()
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.area_drop, "lock");
            if (AppSettings.IsNoLongerPrompt)
            {
                this.LockWindow();
            }
            else
            {
                SelectWindowDialogHelper.Show(ViewModelLocator.Instance.Main, new SelectWindowDialogViewModel());
            }
        }

        /// <summary>
        /// Lets the user pick a window to record and uses that window's rectangle as the region.
        /// BeginSelectWindow and EndSelectWindow are raised as a pair on every path, and the main
        /// window's old visibility is restored on every path.
        /// </summary>
        public void LockWindow()
        {
            ViewModelLocator.Instance.Main.ListVisibility = Visibility.Collapsed;
            var oldVisibility = ViewModelLocator.Instance.Main.WindowVisibility;
            // The main window is hidden and un-minimized before picking, so it neither covers the
            // target nor stays minimized afterwards.
            ViewModelLocator.Instance.Main.WindowVisibility = Visibility.Hidden;
            ViewModelLocator.Instance.Main.WindowState = WindowState.Normal;
            UIRecOptions.RaiseEvent("BeginSelectWindow");
            var hWnd = Utils.ScreenshotLight.Screenshot.SelectWidow(AppSettings.RecHideUI ? 10 : 0);
            // A zero handle, or a window with no area, counts as cancelled: only visibility is
            // restored and the end event is raised.
            if (hWnd == IntPtr.Zero)
            {
                ViewModelLocator.Instance.Main.WindowVisibility = oldVisibility;
                UIRecOptions.RaiseEvent("EndSelectWindow");
                return;
            }
            Rectangle windowRect = WindowHelper.GetWindowRect(hWnd);
            if (windowRect.Width <= 0 || windowRect.Height <= 0)
            {
                ViewModelLocator.Instance.Main.WindowVisibility = oldVisibility;
                UIRecOptions.RaiseEvent("EndSelectWindow");
                return;
            }
            UIRecOptions.GameModeOn = false;
            UIRecOptions.RecordRegionEnabled = true;
            ViewModelLocator.Instance.Main.WindowVisibility = oldVisibility;
            // SelectedRegion is assigned before RegionMode. The SelectedRegion handler therefore
            // runs under the previous mode, and the main window is moved explicitly below instead.
            UIRecOptions.SelectedWindow = hWnd;
            UIRecOptions.SelectedRegion = windowRect;
            UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Window;
            UIRecOptions.RaiseEvent("EndSelectWindow");
            ViewModelLocator.Instance.Main.UpdateMainLocation();
            UIRecOptions.LockSizeRatio = false;
            ViewModelLocator.Instance.Main.RecRegin.ShowLockWindowTip = true;
            ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();
        }

        /// <summary>
        /// Lets the user drag out a region starting from the current one and applies it as a Custom
        /// region. It follows the same hide, restore and begin/end event pairing as LockWindow.
        /// </summary>
        private void SelectRegionCommandImp()
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.area_drop, "select_area");
            Models.UIRecOptions.Instance.IsUseHistoryRegion = false;
            MainWindowViewModel mainWindow = ViewModelLocator.Instance.Main;
            mainWindow.ListVisibility = Visibility.Collapsed;
            var oldVisibility = ViewModelLocator.Instance.Main.WindowVisibility;
            ViewModelLocator.Instance.Main.WindowVisibility = Visibility.Hidden;
            ViewModelLocator.Instance.Main.WindowState = WindowState.Normal;
            UIRecOptions.RaiseEvent("BeginSelectRegion");
            Rectangle drawingRectangle = SelectRegionModel.SelectRegion(mainWindow, UIRecOptions.SelectedRegion, 100, 30);
            // A zero width or height means the selection was cancelled.
            if (drawingRectangle.Width == 0 || drawingRectangle.Height == 0)
            {
                ViewModelLocator.Instance.Main.WindowVisibility = oldVisibility;
                UIRecOptions.RaiseEvent("EndSelectRegion");
                return;
            }
            UIRecOptions.GameModeOn = false;
            UIRecOptions.RecordRegionEnabled = true;
            // Here Custom mode is set before SelectedRegion, so the SelectedRegion handler also
            // moves the main window.
            UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Custom;
            UIRecOptions.SelectedRegion = drawingRectangle;
            ViewModelLocator.Instance.Main.WindowVisibility = oldVisibility;
            UIRecOptions.RaiseEvent("EndSelectRegion");
            ViewModelLocator.Instance.Main.UpdateMainLocation();
            UIRecOptions.LockSizeRatio = false;
            ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();
        }

        /// <summary>
        /// Applies an audio input chosen from the menu. Names not listed in RecordModel.AudioInputs
        /// are ignored. "None" turns audio recording off, while the other names turn it on.
        /// </summary>
        private void SetAudioInputCommandImp(object param)
        {
            string text = param as string;
            if (RecordModel.AudioInputs.Contains(text))
            {
                bool audioEnabled = true;
                switch (text)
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
                        audioEnabled = false;
                        break;
                }
                // Compared before RecordAudioEnabled is updated; SubmitAudioEnabledBehavior runs
                // after, so it reads the new enabled state and input.
                bool audioEnabledChanged = audioEnabled != UIRecOptions.RecordAudioEnabled;
                // "None" is still stored as the selected input, but AudioDescription keeps its
                // last label.
                UIRecOptions.SelectedAudioInput = text;
                if (text != "None")
                {
                    AudioDescription = Localization.Localization.Get(text);
                }
                UIRecOptions.RecordAudioEnabled = audioEnabled;
                if (audioEnabledChanged)
                {
                    SubmitAudioEnabledBehavior();
                }
            }
        }

        /// <summary>
        /// Sets three static flags on UIRecOptions before opening the volume dialog for the current
        /// input, converted by RecordModel.ConvertAudioInput.
        /// </summary>
        private void SetAudioOptionsCommandImp()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_sound_option_mainpanel", 1);
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "options");
            Models.UIRecOptions.SystemAudioLevelRecord = true;
            Models.UIRecOptions.MicrophoneLevelRecord = true;
            Models.UIRecOptions.VolumeLevelRecord = true;
            VolumeSettingDialogHelper.Show(ViewModelLocator.Instance.Main, RecordModel.ConvertAudioInput(UIRecOptions.SelectedAudioInput));
        }

        /// <summary>
        /// While recording, passes the new sound state to RecordManager: "None" when disabled,
        /// otherwise the selected input. When not recording, it reports the sound click and the
        /// on/off state instead.
        /// </summary>
        private void SubmitAudioEnabledBehavior()
        {
            if (!Models.UIRecOptions.Instance.RecordAudioEnabled && Models.RecordManager.IsRecording)
            {
                Models.RecordManager.SetRecordingSoundBehavior("None");
            }
            if (Models.UIRecOptions.Instance.RecordAudioEnabled && Models.RecordManager.IsRecording)
            {
                Models.RecordManager.SetRecordingSoundBehavior(UIRecOptions.SelectedAudioInput);
            }
            if (!Models.RecordManager.IsRecording)
            {
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "sound");
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound, Models.UIRecOptions.Instance.RecordAudioEnabled ? "on" : "off");
            }
        }

        /// <summary>
        /// DoWebcamEdit turns webcam recording off for the dialog and returns the previous flag.
        /// Restoring it here leaves the enabled state as it was before.
        /// </summary>
        private void WebcamSettingCommandImp()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_camera_option_mainpanel", 1);
            bool oldRecordWebcamEnabled = DoWebcamEdit();
            Models.UIRecOptions.Instance.RecordWebcamEnabled = oldRecordWebcamEnabled;
        }

        /// <summary>
        /// Flips teaching mode in both this view model and AppSettings. The first time it is used,
        /// the webcam dialog also opens once.
        /// </summary>
        private void WebcamSetEducateModeCommandImp()
        {
            if (WebcamUseEducate)
            {
                WebcamUseEducate = false;
                AppSettings.IsUsingEducateMode = false;
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_educate_mode_by_webcam_menu", "0");
            }
            else
            {
                WebcamUseEducate = true;
                AppSettings.IsUsingEducateMode = true;
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_educate_mode_by_webcam_menu", "1");
            }

            if (AppSettings.IsFirstUseEducateMode)
            {
                AppSettings.IsFirstUseEducateMode = false;
                bool oldRecordWebcamEnabled = DoWebcamEdit();
                Models.UIRecOptions.Instance.RecordWebcamEnabled = oldRecordWebcamEnabled;
            }
        }

        /// <summary>
        /// Opens the camera settings dialog with a live preview. The preview is stopped after the
        /// dialog closes, whatever the result. Returns the RecordWebcamEnabled value it had on
        /// entry, which callers must write back.
        /// </summary>
        private bool DoWebcamEdit()
        {
            bool oldRecordWebcamEnabled = Models.UIRecOptions.Instance.RecordWebcamEnabled;
            // Webcam recording is switched off while the dialog's own preview runs.
            Models.UIRecOptions.Instance.RecordWebcamEnabled = false;
            CameraSettingDialogViewModel viewModel = new CameraSettingDialogViewModel();
            WebcamModel.Instance.StartWebcamDevicePreview(WebcamModel.Instance.SelectedWebCamDevice, IntPtr.Zero, viewModel);
            // Only a confirmed dialog copies back the webcam index, position and property index.
            // The position index is cast directly to CameraPostion.
            if (CameraSettingDialogHelper.Show(ViewModelLocator.Instance.Main, viewModel))
            {
                Models.UIRecOptions.Instance.SelectedWebcamIndex = (viewModel).SelectedWebcamIndex;
                Models.UIRecOptions.Instance.WebcamPostion = (CameraPostion)(viewModel).WebcamPositionIndex;
                WebcamModel.Instance.SelectedPropertyIndex = (viewModel).SelectedPropertyIndex;
            }

            WebcamModel.Instance.StopWebcamDevicePreview(WebcamModel.Instance.SelectedWebCamDevice, viewModel);

            return oldRecordWebcamEnabled;
        }

        /// <summary>
        /// "None" turns webcam recording off. A WebCamDevice is looked up in
        /// UIRecOptions.WebcamList with ==, and the first match is selected and enabled.
        /// </summary>
        private void SelectWebcamCommandImp(object param)
        {
            if (param as string == "None")
            {
                UIRecOptions.RecordWebcamEnabled = false;
            }
            else
            {
                WebCamDevice webCamDevice = param as WebCamDevice;
                if (webCamDevice != null)
                {
                    // A device not found in the list, or a param of any other type, changes
                    // nothing.
                    for (int i = 0; i < UIRecOptions.WebcamList.Length; i++)
                    {
                        if (webCamDevice == UIRecOptions.WebcamList[i])
                        {
                            UIRecOptions.SelectedWebcamIndex = i;
                            UIRecOptions.RecordWebcamEnabled = true;
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Nudges the selected region by one pixel in the given direction, only while not
        /// recording. Afterwards it always refreshes the main window, the floating region window
        /// and the EndSelectRegion event, even when nothing moved.
        /// </summary>
        private void RectMoveCommandImpl(string param)
        {
            #region AreaMove
            if (!Zenvitor.ScreenRecorderPro3.Models.RecordManager.IsRecording)
            {
                Rectangle allScreenBounds = ScreenHelper.GetAllScreenBounds();

                switch (param)
                {
                    case "Left":
                        // Math.Min(1, gap) gives 1 while there is room and 0 at the screen edge.
                        // Example: Left=0 with the bounds' left at 0 gives 0, and the region is
                        // not rewritten.
                        int left = Math.Min(1, UIRecOptions.SelectedRegion.Left - allScreenBounds.Left);
                        if (left == 0)
                        {
                            break;
                        }
                        UIRecOptions.SelectedRegion = new Rectangle(UIRecOptions.SelectedRegion.Left - left, UIRecOptions.SelectedRegion.Top, UIRecOptions.SelectedRegion.Width, UIRecOptions.SelectedRegion.Height);
                        break;
                    case "Right":
                        int right = Math.Min(1, allScreenBounds.Right - UIRecOptions.SelectedRegion.Right);
                        if (right == 0)
                        {
                            break;
                        }
                        UIRecOptions.SelectedRegion = new Rectangle(UIRecOptions.SelectedRegion.Left + right, UIRecOptions.SelectedRegion.Top, UIRecOptions.SelectedRegion.Width, UIRecOptions.SelectedRegion.Height);
                        break;
                    case "Up":
                        // Up and Down write the region back even when the step is 0, which leaves
                        // it unchanged.
                        int top = Math.Min(1, UIRecOptions.SelectedRegion.Top - allScreenBounds.Top);
                        UIRecOptions.SelectedRegion = new Rectangle(UIRecOptions.SelectedRegion.Left, UIRecOptions.SelectedRegion.Top - top, UIRecOptions.SelectedRegion.Width, UIRecOptions.SelectedRegion.Height);
                        break;
                    case "Down":
                        int bottom = Math.Min(1, allScreenBounds.Bottom - UIRecOptions.SelectedRegion.Bottom);
                        UIRecOptions.SelectedRegion = new Rectangle(UIRecOptions.SelectedRegion.Left, UIRecOptions.SelectedRegion.Top + bottom, UIRecOptions.SelectedRegion.Width, UIRecOptions.SelectedRegion.Height);
                        break;
                    default:
                        break;
                }
                ViewModelLocator.Instance.Main.UpdateMainLocation();
                ViewModelLocator.Instance.RegionFloat.UpdateWindowLocation();
                UIRecOptions.RaiseEvent("EndSelectRegion");
            }
            #endregion
        }

        /// <summary>
        /// Rebuilds the start-recording tip as the localized "BeginRec" text followed by the hotkey
        /// in parentheses.
        /// </summary>
        public void UpdateHotkeyStr()
        {
            BeginRecTip = Localization.Localization.Get("BeginRec") + " (" + AppSettings.HotkeyRecStartStop + ")";
            // Refreshes the audio label only when the selected input is one of
            // RecordModel.AudioInputs.
            if (RecordModel.AudioInputs.Contains(UIRecOptions.SelectedAudioInput))
            {
                AudioDescription = Localization.Localization.Get(UIRecOptions.SelectedAudioInput);
            }
        }
    }
}
