/*
 * Turns a span of an imported video into a GIF. On import it clears old thumbnail subfolders,
 * hooks the player's duration and progress callbacks, builds the size and speed presets, and
 * previews the source. SelectionStart and SelectionEnd, in seconds, are mirrored by TimeSpan
 * properties. Edits made through those TimeSpan properties are checked against the minimum and
 * maximum span and rolled back when out of range. Timeline thumbnails are captured by MediaLib
 * after a short debounce timer and added on the UI dispatcher. Export applies the speed and clip
 * window to the source item, starts the export, then restores the full clip and the preview.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using Timer = System.Timers.Timer;

namespace Zenvitor.LightEditorPro.ViewModels
{


    internal class VideoToGifViewModel : VideoOperateViewModel
    {
        #region Fields
        /// <summary>
        /// 单次塞入timeline的thumbnail宽度
        /// </summary>
        private readonly int thumbnailWidth = 80;
        /// <summary>
        /// Minimum gap in seconds between start and end, used as a clamp when a typed start or end
        /// time is accepted.
        /// </summary>
        private long minDuration = 1;
        private VideoItem sourceItem;

        /// <summary>
        /// Total timeline width in pixels, Duration * 1000 * ZoomRate; it stays 0 until a duration
        /// arrives, which yields zero thumbnails.
        /// </summary>
        private double playerSliderWidth;
        /// <summary>
        /// While false, RaisePropertyChanged skips behavior reporting, so preset changes made in
        /// code are not reported as user clicks.
        /// </summary>
        protected bool CanUploadBehavior = true;
        /// <summary>
        /// 标示预览区域的宽度默认(包含黑边)，默认800
        /// </summary>
        public double playerBackgroundWidth = 800;
        /// <summary>
        /// Pixels per millisecond; with 80-pixel thumbnails every 2000 ms it is 0.04.
        /// </summary>
        private double zoomRate;
        private ObservableCollection<Thumbnail> thumbnails = new ObservableCollection<Thumbnail>();


        /// <summary>
        /// Selection bounds in seconds of output time, that is, after the speed is applied.
        /// </summary>
        private double selectionStart;
        private double selectionEnd;
        private TimeSpan selectionStartTime;
        private TimeSpan selectionEndTime;

        private double showWidth;
        private double showHeight;
        // 最小转换时长
        private double minSelectionDuration = 2;
        // 最大转换时长
        private double maxSelectionDuration = 20;
        private ObservableCollection<GifSizeInfo> gifSizeInfos;
        private GifSizeInfo selectedGifSizeInfo;
        private ObservableCollection<SpeedInfo> speedInfos;
        private SpeedInfo selectedSpeedInfo;
        /// <summary>
        /// Holds no value that the shown code reads back.
        /// </summary>
        private double scrollOffset;
        private string limitedTip;
        /// <summary>
        /// Static, so one lock is shared by every instance; it guards only creation and restart of
        /// selectionChangetimer.
        /// </summary>
        private static object lockObj = new object();
        /// <summary>
        /// One-shot debounce timer for thumbnail capture; it is null whenever no capture is
        /// pending.
        /// </summary>
        private Timer timer;
        /// <summary>
        /// Arguments for the pending capture; each call overwrites them, so only the last call's
        /// file and offset are used.
        /// </summary>
        private string doThumbFilePath;
        private double doTumbFileOffset;
        private string thumbNailPath;
        /// <summary>
        /// 默认预览时间间隔
        /// </summary>
        public double DefultTimeTick { get; set; } = 2000;
        /// <summary>
        /// Set true between the start and the end of a range-thumb drag.
        /// </summary>
        public bool IsDraging { get; set; } = false;

        //调整选区的响应去抖，避免换帧导致的抖动问题
        private Timer selectionChangetimer;
        //超出调整上下限的响应去抖
        private Timer tipTimer;
        private bool isNewFile = false;

        #endregion

        #region Constructors
        /// <summary>
        /// Binds each command to its handler. PlayerSliderWidth starts at 0, and thumbnails go to a
        /// "thumbnails" folder under the app temp directory.
        /// </summary>
        public VideoToGifViewModel()
        {
            RangeThumbDragStartedCommand = new RelayCommand(() => RangeThumbDragStartedCommandImp());
            RangeThumbDragCompletedCommand = new RelayCommand(() => RangeThumbDragCompletedCommandImp());

            UpdateScrollCommand = new RelayCommand<double>((offset) => UpdateScrollCommandImp(offset));
            SelectionStartTextChangeCommand = new RelayCommand(() => SelectionStartTextChangeCommandImp());
            SelectionEndTextChangeCommand = new RelayCommand(() => SelectionEndTextChangeCommandImp());
            MinSelectionLimitedCommand = new RelayCommand(() => MinSelectionLimitedCommandImp());
            MaxSelectionLimitedCommand = new RelayCommand(() => MaxSelectionLimitedCommandImp());

            PlayerSliderWidth = 0;
            thumbNailPath = System.IO.Path.Combine(App.TempDir, "thumbnails");
        }
        #endregion

        #region Properties

        public VideoItem SourceItem
        {
            get => sourceItem;
            set => Set(ref sourceItem, value);
        }

        public DescriptionVideo DescriptionVideo { get; set; }


        public double PlayerSliderWidth
        {
            get => playerSliderWidth;
            set => Set(ref playerSliderWidth, value);
        }

        //播放预览区域的宽度
        public double PlayerBackgroundWidth
        {
            get => playerBackgroundWidth;
            set => Set(ref playerBackgroundWidth, value);
        }
        //缩放比 像素/毫秒
        public double ZoomRate
        {
            get => zoomRate;
            set => Set(ref zoomRate, value);
        }
        public ObservableCollection<Thumbnail> Thumbnails
        {
            get => thumbnails;
            set => Set(ref thumbnails, value);
        }

        /// <summary>
        /// The setter always pushes the value into SelectionStartTime, even when it is unchanged.
        /// The TimeSpan setter stops when nothing differs, so the two never loop.
        /// </summary>
        public double SelectionStart
        {
            get => selectionStart;
            set
            {
                Set(ref selectionStart, value);
                OnSelectionStartChanged(value);
            }
        }
        /// <summary>
        /// Mirrors SelectionStart: each assignment passes the value to SelectionEndTime, which runs
        /// the range check only when the TimeSpan actually changes.
        /// </summary>
        public double SelectionEnd
        {
            get => selectionEnd;
            set
            {
                Set(ref selectionEnd, value);
                OnSelectionEndChanged(value);
            }
        }
        /// <summary>
        /// The inequality guard ends the round trip with SelectionStart. When the change comes from
        /// SelectionStart, the rollback branch writes back the same value, so only direct edits to
        /// this property are rejected.
        /// </summary>
        public TimeSpan SelectionStartTime
        {
            get => selectionStartTime;
            set
            {
                if (value != selectionStartTime)
                {
                    Set(ref selectionStartTime, value);
                    SelectionStartTextChange();
                }
            }
        }
        /// <summary>
        /// Same pattern as SelectionStartTime. Direct edits are validated by
        /// SelectionEndTextChange, and an accepted value is written to SelectionEnd.
        /// </summary>
        public TimeSpan SelectionEndTime
        {
            get => selectionEndTime;
            set
            {
                if (value != selectionEndTime)
                {
                    Set(ref selectionEndTime, value);
                    SelectionEndTextChange();
                }
            }
        }
        public double MinSelectionDuration
        {
            get => minSelectionDuration;
            set => Set(ref minSelectionDuration, value);
        }
        public double MaxSelectionDuration
        {
            get => maxSelectionDuration;
            set => Set(ref maxSelectionDuration, value);
        }

        /// <summary>
        /// Length in seconds, as reported by the player's DurationChanged callback.
        /// </summary>
        public double Duration { get;  set; }
        public double ShowWidth { get => showWidth; set => Set(ref showWidth, value); }
        public double ShowHeight { get => showHeight; set => Set(ref showHeight, value); }

        /// <summary>
        /// Unclamped GIF size computed by OnRefreshShowSize; it is passed to Export.
        /// </summary>
        public Size OutputSize { get; private set; }
        /// <summary>
        /// 播放区域背景的尺寸，包含黑边，作为选择输出尺寸时候限制大小的参考
        /// </summary>
        public Size PlayBorderBackgroundSize { get; set; }
        /// <summary>
        /// Each assignment to SelectedGifSizeInfo recomputes OutputSize and the shown size, even
        /// when the same preset is chosen again.
        /// </summary>
        public ObservableCollection<GifSizeInfo> GifSizeInfos { get => gifSizeInfos; set => Set(ref gifSizeInfos, value); }
        public GifSizeInfo SelectedGifSizeInfo { get => selectedGifSizeInfo; set { Set(ref selectedGifSizeInfo, value); OnRefreshShowSize(); } }

        public ObservableCollection<SpeedInfo> SpeedInfos { get => speedInfos; set => Set(ref speedInfos, value); }
        /// <summary>
        /// A non-null speed is written to the source item and the preview restarts at that speed.
        /// </summary>
        public SpeedInfo SelectedSpeedInfo { get => selectedSpeedInfo; set { Set(ref selectedSpeedInfo, value); if (selectedSpeedInfo != null) { OnRefreshPreview(selectedSpeedInfo.Speed); } } }
        public double ScrollOffset { get => scrollOffset; set => Set(ref scrollOffset, value); }
        public string LimitedTip { get => limitedTip; set => Set(ref limitedTip, value); }

        /// <summary>
        /// Called with true when a range-thumb drag starts and with false when it ends.
        /// </summary>
        public Action<bool> DragingStateChange { get; set; }
        #endregion

        #region Commands

        public ICommand RangeThumbDragStartedCommand { get; private set; }
        public ICommand RangeThumbDragCompletedCommand { get; private set; }

        public ICommand UpdateScrollCommand { get; private set; }
        public ICommand SelectionStartTextChangeCommand { get; private set; }
        public ICommand SelectionEndTextChangeCommand { get; private set; }
        public ICommand MinSelectionLimitedCommand { get; private set; }
        public ICommand MaxSelectionLimitedCommand { get; private set; }
        public ICommand UpdateSelectionCommand { get; private set; }

        #endregion


        #region Methods
        /// <summary>
        /// Only the first item is used, and only when it is a VideoItem. The callbacks are attached
        /// before DescriptionVideo and the presets are set, and the duration handler checks
        /// DescriptionVideo before it captures thumbnails.
        /// </summary>
        public override async Task ImportFile(List<TrackItem> videoItems)
        {
            await base.ImportFile(videoItems);

            VideoItem trackItem = videoItems?.FirstOrDefault() as VideoItem;
            if (trackItem == null)
            {
                return;
            }
            FilePath = trackItem.DescriptionBase.FullPath;
            isNewFile = true;

            // Runs in the background without being awaited; each cached subfolder is deleted
            // separately, and a folder that fails to delete is left in place.
            Task.Factory.StartNew(() =>
            {
                if (Directory.Exists(thumbNailPath))
                {
                    string[] directories = Directory.GetDirectories(thumbNailPath);
                    for (int i = 0; i < directories.Length; i++)
                    {
                        try
                        {
                            Directory.Delete(directories[i], true);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            });
            // The UI updates run synchronously on the dispatcher, so the timeline width is set
            // before the debounced capture reads it. For example, a 12 s video gets the selection
            // 0–12, and a 90 s video gets 0–20.
            PlayerVM.PlayerServer.DurationChanged = (duration) =>
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    Duration = duration;

                    // Keeps the minimum at no more than 2 seconds.
                    MinSelectionDuration = Math.Min(2, minSelectionDuration);
                    MaxSelectionDuration = Math.Min(20, duration);
                    SelectionStart = 0;
                    SelectionEnd = 0 + MaxSelectionDuration;
                    // For example, 80 / 2000 gives 0.04 px/ms, and a 60 s video gets a 2400-pixel
                    // slider.
                    ZoomRate = thumbnailWidth / DefultTimeTick;
                    PlayerSliderWidth = Duration * 1000 * ZoomRate;
                    isNewFile = false;
                });

                if (DescriptionVideo != null && !string.IsNullOrEmpty(FilePath))
                {
                    ReflashThumbnailAction(FilePath, 0);
                }
            };

            // Keeps playback inside the selection. A position past the end or before the start
            // seeks back to SelectionStart, with AllowedToSeekWithoutChangingProgress raised only
            // around that seek.
            PlayerVM.PlayerServer.ProgressChanged = (duration) =>
            {
                if (duration > SelectionEnd || duration < SelectionStart)
                {
                    PlayerVM.PlayerServer.AllowedToSeekWithoutChangingProgress = true;
                    PlayerVM.PlayerServer.SeekTo(SelectionStart);
                    PlayerVM.PlayerServer.AllowedToSeekWithoutChangingProgress = false;
                }
            };

            DescriptionVideo = trackItem.DescriptionBase;
            SourceItem = trackItem;
            PlayerService.Preview(SourceItem, false, 0, 1);

            // Turns behavior reporting off while the presets below are assigned in code; it is
            // turned back on once they are set.
            CanUploadBehavior = false;

            GifSizeInfos = new ObservableCollection<GifSizeInfo>();

            // The Original preset takes the video's own dimensions and is the default; the others
            // are fixed sizes.
            GifSizeInfos.Add(
                        new GifSizeInfo() { DisplayName = Localization.Localization.Get("Original"), IsOriginal = true, Size = new Size(DescriptionVideo.Width, DescriptionVideo.Height), IsDefult = true });
            GifSizeInfos.Add(
                        new GifSizeInfo() { DisplayName = Localization.Localization.Get("BigPic"), Size = new Size(400, 226) });
            GifSizeInfos.Add(
                        new GifSizeInfo() { DisplayName = Localization.Localization.Get("MediumPic"), Size = new Size(280, 158) });
            GifSizeInfos.Add(
                        new GifSizeInfo() { DisplayName = Localization.Localization.Get("SmallPic"), Size = new Size(180, 102) });
            // Each assignment runs OnRefreshShowSize; the second one leaves Original as the
            // selected preset.
            SelectedGifSizeInfo = GifSizeInfos[2];
            SelectedGifSizeInfo = GifSizeInfos[0];

            SpeedInfos = new ObservableCollection<SpeedInfo>();
            SpeedInfos.Add(
                        new SpeedInfo() { DisplayName = "0.5x", Speed = 0.5 });
            SpeedInfos.Add(
                        new SpeedInfo() { DisplayName = "1x", Speed = 1, IsDefult = true });
            SpeedInfos.Add(
                        new SpeedInfo() { DisplayName = "2x", Speed = 2 });
            // Selecting 1x calls OnRefreshPreview with speed 1, which restarts the preview.
            SelectedSpeedInfo = SpeedInfos[1];
            CanUploadBehavior = true;

            HasSource = true;
        }

        /// <summary>
        /// Every notification passes through here. Only the two preset properties are reported, and
        /// only while CanUploadBehavior is true.
        /// </summary>
        public override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
            switch (propertyName)
            {
                case nameof(SelectedGifSizeInfo):
                    if (CanUploadBehavior)
                    {
                        WpsBehaviorHelper.VideotoolsPageButton("click", "main", "size");
                    }
                    break;
                case nameof(SelectedSpeedInfo):
                    if (CanUploadBehavior)
                    {
                        WpsBehaviorHelper.VideotoolsPageButton("click", "main", "speed");
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Restores the default presets without reporting them, then resets the selection as the
        /// duration callback does, using the stored Duration.
        /// </summary>
        protected override void DefaultCommandImpl(object obj)
        {
            base.DefaultCommandImpl(obj);

            CanUploadBehavior = false;
            SelectedGifSizeInfo = GifSizeInfos.FirstOrDefault(item => item.IsDefult);
            SelectedSpeedInfo = SpeedInfos.FirstOrDefault(item => item.IsDefult);
            CanUploadBehavior = true;

            MinSelectionDuration = Math.Min(2, minSelectionDuration);
            MaxSelectionDuration = Math.Min(20, Duration);
            SelectionStart = 0;
            SelectionEnd = 0 + MaxSelectionDuration;
        }

        /// <summary>
        /// The base check runs first. The speed and clip window are applied to SourceItem before
        /// the path is chosen and are always restored before returning.
        /// </summary>
        protected override async Task<bool> ExportCommandImpl()
        {
            if (!await base.ExportCommandImpl())
            {
                return false;
            }

            PlayerService.SetPlaying(1);

            //设置源素材参数
            SetPara();


            // Combines the preset name and the speed, for example "<size name>_0.5".
            exportStr = $"{SelectedGifSizeInfo.DisplayName}_{SelectedSpeedInfo.Speed}";
            // The custom format turns 65 s into 00h01m05s, so a 5–20 s selection of clip.mp4 gives
            // "clip[00h00m05s-00h00m20s].gif".
            string outPath = Path.Combine(OutputDir, Path.GetFileNameWithoutExtension(FilePath) + $"[{SelectionStartTime.ToString(@"hh\hmm\mss\s")}-{SelectionEndTime.ToString(@"hh\hmm\mss\s")}].gif");

            // A null or empty result ends the export; the clip is restored, the preview restarts,
            // and false is returned.
            outPath = SetOutputFilePath(outPath);
            if (string.IsNullOrEmpty(outPath))
            {
                ResetPara();
                PlayerService.Preview(SourceItem, false, 0, 1);
                return false;
            }
            Export(new List<VideoItem> { SourceItem }, OutputSize, outPath, Localization.Localization.Get("GIFConvert"), null);
            //重置源素材参数
            ResetPara();

            PlayerService.Preview(SourceItem, false, 0, 1);
            return true;
        }

        /// <summary>
        /// Offset is in milliseconds of output time and is snapped down to a 2000 ms step. For
        /// example, 4500 becomes 4000; with an 800 px background and a 2400 px slider, ceil(800 /
        /// 80) gives 10 frames. At speed 1 the frame times are 4,000,000, 6,000,000 and so on,
        /// which is milliseconds × 1000 × speed, so speed 2 doubles each value.
        /// </summary>
        public void InitThumbnails(string fileName, double offset)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return;
            }
            double speed = 1;
            if (SelectedSpeedInfo != null)
            {
                speed = SelectedSpeedInfo.Speed;
            }
            offset = offset - (offset % DefultTimeTick);

            string[] images = null;
            int thumbNum = (int)Math.Ceiling(Math.Min(PlayerBackgroundWidth, PlayerSliderWidth) / thumbnailWidth);
            var ptss = new long[thumbNum];
            for (int i = 0; i < thumbNum; i++)
            {
                ptss[i] = (long)((i * DefultTimeTick + offset) * 1000 * speed);
            }

            // The folder is named by Utils.MD5 of the file name; a null result makes Path.Combine
            // return thumbNailPath itself.
            string md5 = CommUtilities.Native.Utils.MD5(fileName, 32);
            string thumbnailFolder = Path.Combine(thumbNailPath, md5 ?? "");

            if (!Directory.Exists(thumbnailFolder))
            {
                Directory.CreateDirectory(thumbnailFolder);
            }
            // Capture runs on the calling thread, which is a timer thread when reached through
            // ReflashThumbnailAction; only the collection updates go to the dispatcher.
            images = MediaLib.CaptureImages(fileName, ptss, thumbnailFolder);
            Application.Current.Dispatcher.Invoke(() =>
            {
                Thumbnails.Clear();
                for (int i = 0; i < images.Length; i++)
                {
                    string thumbnailSource = images[i];

                    // OnLoad reads the image fully at creation, so the temp file is not kept open,
                    // and Freeze makes the frame immutable.
                    BitmapFrame frame = BitmapFrame.Create(
                        new Uri(thumbnailSource), BitmapCreateOptions.None, BitmapCacheOption.OnLoad);

                    frame.Freeze();

                    Thumbnails.Add(new Thumbnail()
                    {
                        ImageSource = frame,
                        TimeTick = ptss.Length > i ? ptss[i] / (int)(1000 * speed) : ptss[ptss.Length - 1] / (int)(1000 * speed),
                        TimeZoomRate = ZoomRate,
                        Width = thumbnailWidth
                    });
                }
            });
        }

        /// <summary>
        /// Debounces thumbnail capture to 100 ms after the last call. A repeat call restarts the
        /// countdown, so five calls 30 ms apart produce one capture. The timer disposes of itself
        /// and clears the field before capturing, so the next call creates a new timer.
        /// </summary>
        public void ReflashThumbnailAction(string filePath, double offset)
        {
            double interval = 100;
            doThumbFilePath = filePath;
            doTumbFileOffset = offset;
            if (timer == null)
            {
                timer = new System.Timers.Timer();
                timer.Elapsed += (a, b) =>
                {
                    timer.Stop();
                    timer.Dispose();
                    timer = null;
                    InitThumbnails(doThumbFilePath, doTumbFileOffset);
                };
                timer.Interval = interval;
                timer.Start();
            }
            else
            {
                timer?.Stop();
                timer?.Start();
            }
        }

        /// <summary>
        /// Re-captures with the last offset used, for example after the width or the speed changes.
        /// </summary>
        public void UpdateThumbnails()
        {
            if (!string.IsNullOrEmpty(FilePath))
            {
                ReflashThumbnailAction(FilePath, doTumbFileOffset);
            }
        }

        /// <summary>
        /// Converts output seconds to source milliseconds. A 2–8 s selection at 2x gives a start of
        /// 4000 and a length of 12000.
        /// </summary>
        private void SetPara()
        {
            SourceItem.Speed = SelectedSpeedInfo.Speed;
            SourceItem.SetClipTime(SelectionStart * 1000 * SelectedSpeedInfo.Speed, (SelectionEnd * 1000 -
                SelectionStart * 1000) * SelectedSpeedInfo.Speed);
        }

        /// <summary>
        /// Sets the clip back to the full length, scaled by the current speed as SetPara does.
        /// </summary>
        private void ResetPara()
        {
            SourceItem.SetClipTime(0, Duration * 1000 * SelectedSpeedInfo.Speed);
        }

        /// <summary>
        /// Raises a second notification so bindings refresh even when the TimeSpan setter saw no
        /// change.
        /// </summary>
        private void OnSelectionStartChanged(double value)
        {
            SelectionStartTime = TimeSpan.FromSeconds(value);
            RaisePropertyChanged(nameof(SelectionStartTime));
        }

        private void OnSelectionEndChanged(double value)
        {
            SelectionEndTime = TimeSpan.FromSeconds(value);
            RaisePropertyChanged(nameof(SelectionEndTime));
        }

        /// <summary>
        /// An accepted value needs start ≥ 0, start &lt; end, and a gap between
        /// MinSelectionDuration and MaxSelectionDuration. With end at 10 s, typing 4 s is accepted,
        /// while typing 9 s leaves a 1 s gap and is rolled back.
        /// </summary>
        private void SelectionStartTextChange()
        {
            Application.Current?.Dispatcher?.Invoke(() =>
            {
                double result = SelectionStartTime.TotalSeconds;
                if (result >= 0 && result < SelectionEnd && SelectionEnd - result <= MaxSelectionDuration && SelectionEnd - result >= MinSelectionDuration)
                {
                    result = Math.Min(result, SelectionEnd - minDuration);
                    result = Math.Max(result, SelectionEnd - Duration);
                    SelectionStart = result;
                }
                else
                {
                    SelectionStartTime = TimeSpan.FromSeconds(SelectionStart);
                    RaisePropertyChanged(nameof(SelectionStartTime));
                }
            });
        }

        /// <summary>
        /// An accepted value must stay within Duration and keep the same gap rules. With a Duration
        /// of 30, a start of 5 and a typed end of 30, the 25 s gap exceeds 20, so the end is rolled
        /// back.
        /// </summary>
        private void SelectionEndTextChange()
        {
            Application.Current?.Dispatcher?.Invoke(() =>
            {
                double result = SelectionEndTime.TotalSeconds;
                if (result > SelectionStart && result <= Duration && result - SelectionStart <= MaxSelectionDuration && result - SelectionStart >= MinSelectionDuration)
                {
                    result = Math.Max(result, SelectionStart + minDuration);
                    result = Math.Min(result, SelectionStart + Duration);
                    SelectionEnd = result;
                }
                else
                {
                    SelectionEndTime = TimeSpan.FromSeconds(SelectionEnd);
                    RaisePropertyChanged(nameof(SelectionEndTime));
                }
            });
        }

        /// <summary>
        /// Parses TimeSpan text into seconds, so "00:01:05" gives 65; text that fails to parse
        /// gives 0.
        /// </summary>
        private double CheckSelectionEffective(string text)
        {
            TimeSpan result;
            if (TimeSpan.TryParse(text, out result))
            {
                return result.TotalSeconds;
            }
            return 0;
        }

        /// <summary>
        /// Scales the chosen preset to the video's aspect ratio. A landscape video keeps the preset
        /// width; for example, 1920x1080 with 400 gives 400x225. A square or portrait video uses
        /// the preset width as its height, or the video height for Original; for example,
        /// 1080x1920 with 280 gives 157.5x280. The shown size is clamped to the background on
        /// each axis separately.
        /// </summary>
        internal void OnRefreshShowSize()
        {
            if (DescriptionVideo == null || SelectedGifSizeInfo == null)
            {
                return;
            }
            double maxWidth = PlayBorderBackgroundSize.Width;
            double maxHeight = PlayBorderBackgroundSize.Height;
            double width = DescriptionVideo.Width;
            double height = DescriptionVideo.Height;
            double rate = width / height;
            // A ratio of exactly 1, a square video, falls to the height branch.
            if (rate > 1)
            {
                // 宽为标准
                width = SelectedGifSizeInfo.Size.Width;
                height = width / rate;
            }
            else
            {
                // 高为标准
                height = SelectedGifSizeInfo.IsOriginal ? SelectedGifSizeInfo.Size.Height : SelectedGifSizeInfo.Size.Width;
                width = height * rate;
            }
            // Only the shown size is clamped, and each axis is clamped separately, so 400x225 in a
            // 300x300 background shows as 300x225.
            OutputSize = new Size(width, height);
            ShowWidth = Math.Min(width, maxWidth);
            ShowHeight = Math.Min(height, maxHeight);
        }
        /// <summary>
        /// A null source or a speed of 0 is ignored; otherwise the preview restarts and keeps its
        /// current playing state.
        /// </summary>
        private void OnRefreshPreview(double speed)
        {
            if (SourceItem == null || speed == 0)
            {
                return;
            }
            SourceItem.Speed = speed;
            PlayerService.Preview(SourceItem, (PlayerVM?.PlayerServer?.Playing ?? false), 0, 1);
        }

        /// <summary>
        /// Only the first call creates the timer, so its action and interval are the ones used.
        /// Later calls within the window only restart the countdown. The action runs on the timer
        /// thread, outside the lock.
        /// </summary>
        public void UpdateSelectionDebounceAction(Action doAction, double interval = 1000)
        {
            lock (lockObj)
            {
                if (selectionChangetimer == null)
                {
                    selectionChangetimer = new Timer();
                    selectionChangetimer.Elapsed += (a, b) =>
                    {
                        selectionChangetimer?.Stop();
                        selectionChangetimer?.Dispose();
                        selectionChangetimer = null;
                        doAction?.Invoke();
                    };
                    selectionChangetimer.Interval = interval;
                    selectionChangetimer.Start();
                }
                else
                {
                    selectionChangetimer.Stop();
                    selectionChangetimer.Start();
                }
            }
        }

        /// <summary>
        /// Pauses playback while a range thumb is dragged and reports the drag state.
        /// </summary>
        private void RangeThumbDragStartedCommandImp()
        {
            IsDraging = true;
            PlayerVM?.PlayerServer?.PlayOrPause(false);
            DragingStateChange?.Invoke(IsDraging);
        }
        /// <summary>
        /// Seeks to the new start before calling PlayOrPause with its default argument, then
        /// reports that the drag has ended.
        /// </summary>
        private void RangeThumbDragCompletedCommandImp()
        {
            IsDraging = false;
            if (PlayerVM != null)
            {
                PlayerVM.PlayerServer.SeekTo(SelectionStart);
                PlayerVM?.PlayerServer?.PlayOrPause();
            }
            DragingStateChange?.Invoke(IsDraging);

        }
        /// <summary>
        /// Converts a pixel scroll to milliseconds; scrolling 400 px gives 400 / 80 * 2000 = 10000,
        /// so capture starts at 10 s.
        /// </summary>
        private void UpdateScrollCommandImp(double scrollOffset)
        {

            double timetick = scrollOffset / thumbnailWidth * DefultTimeTick;

            ReflashThumbnailAction(FilePath, timetick);
        }
        private void SelectionStartTextChangeCommandImp()
        {
        }
        private void SelectionEndTextChangeCommandImp()
        {
        }
        /// <summary>
        /// Fills "{i}" with the minimum, for example "2s". The tip clears after 2 s, and a repeat
        /// call restarts that countdown.
        /// </summary>
        private void MinSelectionLimitedCommandImp()
        {
            LimitedTip = Lang.Get("GifLimitedText1").Replace("{i}", MinSelectionDuration.ToString() + "s");

            if (tipTimer == null)
            {
                tipTimer = new System.Timers.Timer(2000);
                tipTimer.Elapsed += (object s, ElapsedEventArgs e) =>
                {
                    Application.Current?.Dispatcher?.Invoke(() =>
                    {
                        LimitedTip = "";
                    });
                    tipTimer.Stop();
                    tipTimer.Dispose();
                    tipTimer = null;
                };
                tipTimer.Start();
            }
            else
            {
                tipTimer.Stop();
                tipTimer.Start();
            }
        }
        /// <summary>
        /// Shares tipTimer with the minimum tip, so either message replaces the other and restarts
        /// the same 2 s countdown. The limit shows as, for example, "20s" or "12s" for a 12 s
        /// video.
        /// </summary>
        private void MaxSelectionLimitedCommandImp()
        {
            LimitedTip = Lang.Get("GifLimitedText2").Replace("{i}", MaxSelectionDuration.ToString() + "s");

            if (tipTimer == null)
            {
                tipTimer = new System.Timers.Timer(2000);
                tipTimer.Elapsed += (object s, ElapsedEventArgs e) =>
                {
                    Application.Current?.Dispatcher?.Invoke(() =>
                    {
                        LimitedTip = "";
                    });
                    tipTimer.Stop();
                    tipTimer.Dispose();
                    tipTimer = null;
                };
                tipTimer.Start();
            }
            else
            {
                tipTimer.Stop();
                tipTimer.Start();
            }
        }


        #endregion

    }
    /// <summary>
    /// GIF尺寸参数
    /// </summary>
    public class GifSizeInfo
    {
        /// <summary>
        /// 显示名称
        /// </summary>
        public string DisplayName { get; set; }
        /// <summary>
        /// 是否原始
        /// </summary>
        public bool IsOriginal { get; set; } = false;
        /// <summary>
        /// 是否默认
        /// </summary>
        public bool IsDefult { get; set; } = false;
        /// <summary>
        /// 尺寸参数
        /// </summary>
        public Size Size { get; set; }
        /// <summary>
        /// Shows DisplayName in lists; a null DisplayName makes this throw.
        /// </summary>
        public override string ToString()
        {
            return DisplayName.ToString();
        }
    }
    /// <summary>
    /// 速度参数
    /// </summary>
    public class SpeedInfo
    {
        /// <summary>
        /// 显示名称
        /// </summary>
        public string DisplayName { get; set; }
        /// <summary>
        /// 是否默认
        /// </summary>
        public bool IsDefult { get; set; } = false;
        /// <summary>
        /// 速度参数
        /// </summary>
        public double Speed { get; set; }
        /// <summary>
        /// Same as GifSizeInfo: returns DisplayName, and a null DisplayName makes this throw.
        /// </summary>
        public override string ToString()
        {
            return DisplayName.ToString();
        }
    }
}
