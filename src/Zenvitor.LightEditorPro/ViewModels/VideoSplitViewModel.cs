/*
 * Drives a timeline editor that cuts one imported video into segments, trims or deletes them, and
 * exports the kept parts as one file or as one file per segment. SourceItems is the shared state:
 * its change handler updates HasSource, CanDelete, the split marks and CanCut, and most edits end
 * by asking EditeOperate.Instance for a throttled preview of the whole list. Seconds become track
 * pixels by multiplying with EditeOperate.Instance.FrameRate, which ImportFile derives from
 * ViewWidth and the video length. Splits and deletions are wrapped in action objects handed to
 * ActionManager, and undo and redo are held off by a 500 ms timer after each use. The selection
 * start and end times are clamped after every change and map to the selected item's clip times,
 * which are kept in microseconds.
 */
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Infrastructure.Extension;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Undo;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Extension;
using Zenvitor.Media.Editing.Model;
using GalaSoft.MvvmLight.Command;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>
    /// Before ImportFile runs, the timeline uses defaultTrackSeconds and whatever FrameRate
    /// EditeOperate.Instance already holds; ImportFile replaces both with values fitted to the
    /// imported video.
    /// </summary>
    class VideoSplitViewModel : VideoOperateViewModel
    {
        /// <summary>
        /// 撤销重做管理类
        /// </summary>
        internal readonly ActionManagerEx ActionManager;
        /// <summary>
        /// 用于控制预览播放频率
        /// </summary>
        private Throttler throttler;
        /// <summary>
        /// 用于控制撤销重做频率
        /// </summary>
        private readonly Timer doTimer;

        /// <summary>
        /// 默认轨道时间
        /// </summary>
        private readonly double defaultTrackSeconds = 1;
        public ICollectionView ItemsView { get; set; }
        /// <summary>
        /// 视图宽度
        /// </summary>
        public double ViewWidth { get; set; }
        /// <summary>
        /// 素材列表
        /// </summary>
        private ObservableCollection<VideoItem> sourceItems = new ObservableCollection<VideoItem>();
        /// <summary>
        /// 素材列表
        /// </summary>
        public ObservableCollection<VideoItem> SourceItems
        {
            get { return sourceItems; }
            set
            {
                Set(nameof(SourceItems), ref sourceItems, value);
            }
        }

        /// <summary>
        /// 分割后视频列表(剪掉的)
        /// </summary>
        public List<VideoItem> ValidItems
        {
            // Keeps only clips whose Clip_duration is positive, so zero-length segments produce no
            // export output.
            get
            {
                return SourceItems.Where(x => x.InnerClipTime.Clip_duration > 0).ToList();
            }
        }
        /// <summary>
        /// 登入合成顺序的素材
        /// </summary>
        public List<VideoItem> OrderItems
        {
            // Returns a new list in the current collection order; Split and SetCutEnabled scan it
            // by position and SetSplitMark marks it by index.
            get
            {
                return SourceItems.ToList();
            }
        }

        private double totalWidth;
        /// <summary>
        /// Pixel width of the timeline; in this class only the TotalDuration setter assigns it.
        /// </summary>
        public double TotalWidth
        {
            get { return totalWidth; }
            set
            {
                Set(nameof(TotalWidth), ref totalWidth, value);
            }
        }
        /// <summary>
        /// Length of the imported video in seconds, at least defaultTrackSeconds; RefreshTrack
        /// never lets TotalDuration fall below it.
        /// </summary>
        public double InitTotalDuration { get; set; }
        private double totalDuration;
        public double TotalDuration
        {
            get { return totalDuration; }
            set
            {
                Set(nameof(TotalDuration), ref totalDuration, value);
                // Seconds times FrameRate gives pixels, plus 20 of padding: 60 s at FrameRate 5
                // gives 300 + 20 = 320.
                TotalWidth = Math.Round(value * EditeOperate.Instance.FrameRate) + 20;
            }
        }
        private double tickFrequency = 5;
        /// <summary>
        /// 刻度尺频率
        /// </summary>
        public double TickFrequency
        {
            get { return tickFrequency; }
            set
            {
                Set(nameof(TickFrequency), ref tickFrequency, value);
            }
        }
        private bool isSeparateExport = false;
        /// <summary>
        /// 分割素材导出为多个文件
        /// </summary>
        public bool IsSeparateExport
        {
            get { return isSeparateExport; }
            set
            {
                Set(nameof(IsSeparateExport), ref isSeparateExport, value);
            }
        }

        private bool isThumbMouseEnter;
        public bool IsThumbMouseEnter
        {
            get { return isThumbMouseEnter; }
            set { Set(nameof(IsThumbMouseEnter), ref isThumbMouseEnter, value); }
        }
        private bool isChoosingExportFile = false;
        public bool IsChoosingExportFile
        {
            get { return isChoosingExportFile; }
            set { Set(nameof(IsChoosingExportFile), ref isChoosingExportFile, value); }
        }
        /// <summary>
        /// 当前时间
        /// </summary>
        public double Progress
        {
            get
            {
                // Returns 0 when there is no player or no source, so position-based lookups such
                // as Split then find no item.
                if (PlayerVM?.PlayerServer != null && HasSource)
                {
                    return PlayerVM.PlayerServer.Progress;
                }

                return 0;
            }
        }
        /// <summary>
        /// 当前时间宽度
        /// </summary>
        public double ProgressWidth
        {
            get
            {
                // Pixel offset of the playhead on the track: 12 s at FrameRate 5 is 60.
                return Progress * EditeOperate.Instance.FrameRate;
            }
        }
        /// <summary>
        /// 是否可以重做
        /// </summary>
        public bool CanRedo
        {
            get
            {
                // Both CanRedo and CanUndo also need CanDo, which is false from an undo or redo
                // until the next doTimer tick.
                return ActionManager.CanRedo && CanDo;
            }
        }
        /// <summary>
        /// 是否可以撤销
        /// </summary>
        public bool CanUndo
        {
            get
            {
                return ActionManager.CanUndo && CanDo;
            }
        }
        /// <summary>
        /// 是否可以删除素材
        /// </summary>
        public bool CanDelete
        {
            get
            {
                // False when only one item remains, so the last clip cannot be deleted through
                // anything that checks this.
                return SourceItems != null && SourceItems.Count > 1;
            }
        }

        /// <summary>
        /// Plain auto property with no notification of its own; DoTimer_Elapsed raises CanRedo and
        /// CanUndo after setting it.
        /// </summary>
        public bool CanDo
        {
            get;
            set;
        } = true;
        private bool canCut = false;
        /// <summary>
        /// 可以分割
        /// </summary>
        public bool CanCut
        {
            get { return canCut; }
            set
            {
                Set(nameof(CanCut), ref canCut, value);
            }
        }

        private VideoItem selectedItem;
        /// <summary>
        /// 选中的素材
        /// </summary>
        public VideoItem SelectedItem
        {
            get { return selectedItem; }
            set
            {
                // The old handler is detached only when another item is assigned, and
                // SetSelectionTime runs on every assignment, even when the same item is
                // assigned again.
                if (selectedItem != null && value != selectedItem)
                    selectedItem.PropertyChanged -= SelectedItem_PropertyChanged;
                if (value != selectedItem)
                {
                    // Subscribing lets changes to the item's SelectionTime and IsStretch flow back
                    // into this view model; clearing the selection also turns IsStretch off.
                    if (value != null)
                        value.PropertyChanged += SelectedItem_PropertyChanged;
                    else
                        IsStretch = false;
                    Set(nameof(SelectedItem), ref selectedItem, value);
                }
                SetSelectionTime();
            }
        }

        private TimeSpan selectionStartTime = TimeSpan.Zero;
        public TimeSpan SelectionStartTime
        {
            get { return selectionStartTime; }
            set
            {
                if (value != selectionStartTime)
                {
                    // After storing, the clamp may assign a corrected value, which re-enters this
                    // setter once and then passes the range check.
                    Set(nameof(SelectionStartTime), ref selectionStartTime, value);
                    SelectionStartTextChange();
                }
            }
        }
        private TimeSpan selectionEndTime = TimeSpan.Zero;
        public TimeSpan SelectionEndTime
        {
            get { return selectionEndTime; }
            set
            {
                if (value != selectionEndTime)
                {
                    // Same pattern as SelectionStartTime: store first, then clamp against the
                    // start time and the item's source duration.
                    Set(nameof(SelectionEndTime), ref selectionEndTime, value);
                    SelectionEndTextChange();
                }
            }
        }

        private bool isStretch = false;
        /// <summary>
        /// 是否拉伸画面填满
        /// </summary>
        public bool IsStretch
        {
            get { return isStretch; }
            set { Set(nameof(IsStretch), ref isStretch, value); }
        }

        public ICommand ContentPresenterOnLoaded
        {
            get; private set;
        }

        public ICommand DeleteCommand
        {
            get; private set;
        }

        public ICommand DeleteSomeCommand
        {
            get; private set;
        }

        public ICommand SplitCommand
        {
            get; private set;
        }

        public ICommand RedoCommand
        {
            get; private set;
        }

        public ICommand UndoCommand
        {
            get; private set;
        }


        public VideoSplitViewModel()
        {
            // Preview requests arriving within 800 ms of each other go through this one throttler.
            throttler = new Throttler(TimeSpan.FromMilliseconds(800));
            ActionManager = new ActionManagerEx();
            // Recording, undoing or redoing changes the action list, so the bound CanRedo and
            // CanUndo are refreshed here.
            ActionManager.CollectionChanged += (a, b) =>
            {
                RaisePropertyChanged("CanRedo");
                RaisePropertyChanged("CanUndo");
            };
            // Sizes the empty timeline from defaultTrackSeconds and the FrameRate
            // EditeOperate.Instance holds at construction.
            TotalDuration = defaultTrackSeconds;
            SourceItems = new ObservableCollection<VideoItem>();
            // Attached to the collection created just above; every add, remove or clear refreshes
            // HasSource, delete availability, split marks and CanCut.
            SourceItems.CollectionChanged += (s, e) =>
            {
                HasSource = SourceItems.Count > 0;
                RaisePropertyChanged("Duration");
                RaisePropertyChanged("CanDelete");
                SetSplitMark();
                SetCutEnabled();
            };
            ContentPresenterOnLoaded = new RelayCommand<object>((object param) => ContentPresenterOnLoadedImpl(param));
            DeleteCommand = new RelayCommand<object>(param => DeleteCommandImpl(param));
            DeleteSomeCommand = new RelayCommand<object>(param => DeleteSomeCommandImpl(param));
            SplitCommand = new RelayCommand<object>(param => SplitCommandImpl(param));
            RedoCommand = new RelayCommand<object>((object param) => RedoCommandImpl(param));
            UndoCommand = new RelayCommand<object>((object param) => UndoCommandImpl(param));

            // Only the interval is set here; undo and redo start the timer.
            doTimer = new Timer();
            doTimer.Interval = 500;
            doTimer.Elapsed += DoTimer_Elapsed;
        }

        private void DoTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // System.Timers.Timer raises Elapsed on a thread-pool thread and, with its default
            // AutoReset, keeps firing every 500 ms after the first start, each time setting CanDo
            // to true again.
            CanDo = true;
            RaisePropertyChanged(nameof(CanRedo));
            RaisePropertyChanged(nameof(CanUndo));
        }

        public override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);

            // Any change notification for IsSeparateExport that passes through here also sends a
            // behavior event.
            switch (propertyName)
            {
                case nameof(IsSeparateExport):
                    WpsBehaviorHelper.VideotoolsPageButton("click", "main", "onebyone");
                    break;
            }
        }

        public async override Task ImportFile(List<TrackItem> videoItems)
        {
            await base.ImportFile(videoItems);
            // Only the first item is used; an empty list or a first item that is not a VideoItem
            // returns after the base import without touching the timeline.
            VideoItem firstItem = videoItems.FirstOrDefault() as VideoItem;
            if (firstItem == null)
            {
                return;
            }
            // Clears the history so undo cannot act on clips from a previous import.
            ActionManager.Clear();
            FilePath = firstItem.DescriptionBase.FullPath;
            VideoItem videoItem = firstItem;
            // Example: ViewWidth 1000 and a 200 s video give FrameRate Math.Round(5.0, 1) = 5; a
            // 10 s video gives 100, which is capped to 20 below.
            double totalDuration = Math.Max(defaultTrackSeconds, firstItem.DescriptionBase.DurationValue.TotalSeconds);
            EditeOperate.Instance.FrameRate = Math.Round(ViewWidth / totalDuration, 1);
            if (EditeOperate.Instance.FrameRate > 20)
            {
                EditeOperate.Instance.FrameRate = 20;
            }
            firstItem.FrameRateChanged();
            // One tick per roughly 100 pixels: FrameRate 5 gives 20 s ticks, FrameRate 20 gives 5,
            // and values under 5 are raised to 5.
            double frequency = Math.Round(100 / EditeOperate.Instance.FrameRate);
            TickFrequency = frequency < 5 ? 5 : frequency;
            // Setting TotalDuration also recomputes TotalWidth with the new FrameRate.
            InitTotalDuration = TotalDuration = totalDuration;
            // Clearing and adding fire the SourceItems handler, so HasSource, marks and CanCut
            // follow the new single clip.
            SourceItems.Clear();
            SourceItems.Add(videoItem);
            videoItem.IsSelected = true;

            // Starts the preview paused at 0 s.
            SetPreview(false, 0);
        }
        protected override async Task<bool> ExportCommandImpl()
        {
            IsChoosingExportFile = false;
            // A false result from the base, such as a cancelled choice, ends the export before
            // anything is written.
            if (!await base.ExportCommandImpl())
            {
                return false;
            }

            // 导出有效对象
            List<VideoItem> CurrentValidItems = ValidItems;
            if (CurrentValidItems.Count == 0)
            {
                return false;
            }
            // The player state is changed before the export starts.
            PlayerService.SetPlaying(1, null);

            IsUpload = false;
            // Every output uses the pixel size of the first valid segment.
            var first = CurrentValidItems.FirstOrDefault();
            if (IsSeparateExport)
            {
                Dictionary<VideoItem, string> outPathMaths = new Dictionary<VideoItem, string>();
                foreach (var item in CurrentValidItems)
                {
                    // Each name ends with the segment start taken from microseconds: Start_time
                    // 90,000,000 is 90 s, written as "000130".
                    string outPath = Path.Combine(OutputDir,
                        Path.GetFileNameWithoutExtension(FilePath) +
                        "-" + Localization.Localization.Get("VideoSplit") +
                        "-" + DateTime.Now.ToString("yyyyMMdd-HHmmss") +
                        "-" + TimeSpan.FromSeconds((item.InnerClipTime.Start_time * 1.0 / 1000 / 1000)).ToString("hhmmss") +
                        ".mp4");
                    outPathMaths.Add(item, outPath);
                }
                // Records how many files this export produces: one per segment here, "1" for a
                // combined export.
                exportStr = outPathMaths.Count.ToString();
                ExportSeparate(outPathMaths, new Size(first.DescriptionBase.Width, first.DescriptionBase.Height), Localization.Localization.Get("VideoSplit"));
            }
            else
            {
                exportStr = "1";
                string outPath = Path.Combine(OutputDir,
                       Path.GetFileNameWithoutExtension(FilePath) +
                       "-" + Localization.Localization.Get("VideoSplit") +
                       "-" + DateTime.Now.ToString("yyyyMMdd-HHmmss") +
                       ".mp4");
                // SetOutputFilePath may return an empty path, which ends the export with false.
                outPath = SetOutputFilePath(outPath);
                if (string.IsNullOrEmpty(outPath)) return false;
                Export(CurrentValidItems, new Size(first.DescriptionBase.Width, first.DescriptionBase.Height), outPath, Localization.Localization.Get("VideoSplit"));
            }

            // Resumes the preview with the current play state and position.
            SetPreview();

            return true;
        }

        protected override async Task<bool> ExportCloudCommandImpl(object obj)
        {
            // Same flow as the local export but into OutputCloudDir with IsUpload true; here the
            // combined path is used as built, without SetOutputFilePath, and exportStr is not set.
            IsChoosingExportFile = false;
            if (!await base.ExportCloudCommandImpl(obj))
            {
                return false;
            }
            // 导出有效对象
            List<VideoItem> CurrentValidItems = ValidItems;
            if (CurrentValidItems.Count == 0)
            {
                return false;
            }
            IsUpload = true;
            var first = CurrentValidItems.FirstOrDefault();
            if (IsSeparateExport)
            {
                Dictionary<VideoItem, string> outPathMaths = new Dictionary<VideoItem, string>();
                foreach (var item in CurrentValidItems)
                {
                    string outPath = Path.Combine(OutputCloudDir,
                        Path.GetFileNameWithoutExtension(FilePath) +
                        "-" + Localization.Localization.Get("VideoSplit") +
                        "-" + DateTime.Now.ToString("yyyyMMdd-HHmmss") +
                        "-" + TimeSpan.FromSeconds((item.InnerClipTime.Start_time * 1.0 / 1000 / 1000)).ToString("hhmmss") +
                        ".mp4");
                    outPathMaths.Add(item, outPath);
                }
                ExportSeparate(outPathMaths, new Size(first.DescriptionBase.Width, first.DescriptionBase.Height), Localization.Localization.Get("VideoSplit"));

            }
            else
            {
                string outPath = Path.Combine(OutputCloudDir,
                         Path.GetFileNameWithoutExtension(FilePath) +
                         "-" + Localization.Localization.Get("VideoSplit") +
                         "-" + DateTime.Now.ToString("yyyyMMdd-HHmmss") +
                         ".mp4");
                Export(CurrentValidItems, new Size(first.DescriptionBase.Width, first.DescriptionBase.Height), outPath, Localization.Localization.Get("VideoSplit"));
            }
            SetPreview();
            return true;
        }

        protected override void DefaultCommandImpl(object obj)
        {
            // Resets the timeline to one full-length clip built from the current first item and
            // clears the undo history.
            base.DefaultCommandImpl(obj);
            if (SourceItems != null && SourceItems.Count > 0)
            {
                ActionManager.Clear();
                // The new VideoItem is built from the first item's JSON form rather than reusing
                // the existing instance.
                VideoItem videoItem = SourceItems.FirstOrDefault().JsonToString().JsonFromString<VideoItem>();
                videoItem.TrackLeft = 0;
                // SetClipTime takes milliseconds here: start 0 and the whole source length.
                videoItem.SetClipTime(0, videoItem.DescriptionBase.DurationValue.TotalMilliseconds);
                SourceItems.Clear();
                SourceItems.Add(videoItem);
                var b = PlayerVM?.PlayerServer?.Playing;
                // Restarts the preview from 0 s, keeping the current play or pause state.
                SetPreview(b.Value, 0);
                RaisePropertyChanged("default");
            }

        }

        private void ContentPresenterOnLoadedImpl(object o)
        {
            // The element comes from the routed event's source; its templated parent or nearest
            // ContentPresenter ancestor is the container inside the items panel.
            var fr = (o as RoutedEventArgs)?.Source as FrameworkElement;
            var cp = (fr?.TemplatedParent as ContentPresenter) ?? fr?.FindVisualAncestorByType<ContentPresenter>();
            if (cp != null)
            {
                // Panel.ZIndex only orders direct children of a panel, so the container's ZIndex
                // is bound one way to the element's ZIndex to let the element's value take effect.
                BindingOperations.SetBinding(cp, Panel.ZIndexProperty, new Binding
                {
                    Source = fr,
                    Path = new PropertyPath(Panel.ZIndexProperty),
                    Mode = BindingMode.OneWay
                });
            }
        }

        private void DeleteCommandImpl(object obj)
        {
            WpsBehaviorHelper.VideotoolsPageButton("click", "main", "delete");
            // A non-VideoItem parameter does nothing; otherwise the item is removed through an
            // action recorded in ActionManager.
            VideoItem videoItem = obj as VideoItem;
            if (videoItem != null)
            {
                RemoveVideoItemAction action = new RemoveVideoItemAction(this, new List<VideoItem>() { videoItem });
                ActionManager.RecordAction(action);
            }

        }

        private void DeleteSomeCommandImpl(object obj)
        {
            WpsBehaviorHelper.VideotoolsPageButton("click", "main", "delete");
            // Deletes every item with IsSelected set, in one action; nothing is recorded when none
            // are selected.
            var videoItem = SourceItems.Where(o => o.IsSelected).ToList();
            if (videoItem != null && videoItem.Count > 0)
            {
                RemoveVideoItemAction action = new RemoveVideoItemAction(this, videoItem);
                ActionManager.RecordAction(action);
            }

        }

        private void SplitCommandImpl(object obj)
        {
            // A null parameter becomes an empty string; "cut" and "cut2" only choose which
            // behavior event is sent, and any value still splits.
            var wpsStr = (obj ?? "").ToString();
            if (wpsStr == "cut")
            {
                WpsBehaviorHelper.VideotoolsPageButton("click", "main", "click_section");
            }
            else if (wpsStr == "cut2")
            {
                WpsBehaviorHelper.VideotoolsPageButton("click", "main", "cut");
            }

            // Pausing first fixes Progress, so the split position is the paused playhead.
            PlayerVM?.Pause();
            Split();

        }

        private void RedoCommandImpl(object obj)
        {
            // Blocks further undo and redo until doTimer next fires, about 500 ms later.
            CanDo = false;
            doTimer.Start();
            ActionManager.Redo();
            WpsBehaviorHelper.VideotoolsPageButton("click", "main", "recover");
        }

        private void UndoCommandImpl(object obj)
        {
            CanDo = false;
            doTimer.Start();
            ActionManager.Undo();
            WpsBehaviorHelper.VideotoolsPageButton("click", "main", "revocation");
        }

        /// <summary>
        /// 播放预览 [当前播放]
        /// </summary>
        public void SetPreview()
        {
            var b = PlayerVM?.PlayerServer?.Playing;
            SetPreview(b.Value, Progress);
        }

        public void SetPreviewInBackground()
        {
            var b = PlayerVM?.PlayerServer?.Playing;
            SetPreviewInBackground(b.Value, Progress);
        }
        /// <summary>
        /// 播放预览
        /// </summary>
        /// <param name="playing">true:播放 false:暂停</param>
        /// <param name="progress">要播放的时间点 单位秒</param>
        public void SetPreview(bool playing, double progress)
        {
            // The work goes through the throttler; an empty list asks for an empty preview instead
            // of building one.
            throttler.Throttle(async () =>
            {
                if (SourceItems.Count == 0)
                {
                    EditeOperate.Instance.PreviewEmpty();
                    return;
                }

                // The preview takes its frame size from the first item in collection order.
                var size = OrderItems.FirstOrDefault().PixelSize;

                EditeOperate.Instance.Preview(SourceItems.ToList(),
                       size, playing, progress);
            });
        }

        /// <summary>
        /// 播放预览
        /// </summary>
        /// <param name="playing">true:播放 false:暂停</param>
        /// <param name="progress">要播放的时间点 单位秒</param>
        public void SetPreviewInBackground(bool playing, double progress)
        {
            throttler.Throttle(async () =>
            {
                if (SourceItems.Count == 0)
                {
                    EditeOperate.Instance.PreviewEmpty();
                    return;
                }

                var size = OrderItems.FirstOrDefault().PixelSize;
                // Same as SetPreview, but the preview build runs on a thread-pool thread through
                // Task.Run.
                await Task.Run(() => EditeOperate.Instance.Preview(SourceItems.ToList(),
                       size, playing, progress));
            });
        }

        /// <summary>
        /// 分割
        /// </summary>
        public void Split()
        {
            // Finds the clip strictly containing the playhead: at 12 s and FrameRate 5 the pixel
            // position 60 must lie between TrackLeft and TrackLeft + TrackWidth, so a playhead
            // exactly on a clip edge splits nothing.
            var frameServer = OrderItems.FirstOrDefault(o => Progress * EditeOperate.Instance.FrameRate > o.TrackLeft
                && Progress * EditeOperate.Instance.FrameRate < o.TrackLeft + o.TrackWidth);

            if (frameServer == null)
            {
                return;
            }
            // The copy is taken before the action is recorded, so it holds the item's state before
            // the split; the action gets both the original and the copy.
            var frameServerCopy = frameServer.JsonToString().JsonFromString<VideoItem>();
            VideoSplitAction action = new VideoSplitAction(this, Progress, frameServer, frameServerCopy);
            ActionManager.RecordAction(action);
        }

        public void RefreshTrackValue()
        {
            // Packs clips edge to edge in TrackLeft order: widths 100 and 50 give left edges 0 and
            // 100.
            double trackLeft = 0;
            var list = SourceItems.OrderBy(o => o.TrackLeft).ToList();
            list.ForEach(videoItem =>
            {
                videoItem.TrackLeft = trackLeft;
                trackLeft += videoItem.TrackWidth;
            });
            SetPreview();
        }

        public void SetCutEnabled()
        {
            // Uses the same strict playhead test as Split, so CanCut is true exactly when Split
            // would find a clip.
            var frameServer = OrderItems.FirstOrDefault(o => Progress * EditeOperate.Instance.FrameRate > o.TrackLeft
                && Progress * EditeOperate.Instance.FrameRate < o.TrackLeft + o.TrackWidth);
            if (frameServer == null)
            {
                CanCut = false;
            }
            else
            {
                CanCut = true;
            }
        }

        public void SetSplitMark()
        {
            var items = OrderItems;
            var count = items.Count;
            // The first clip in order gets no mark; every later clip gets one.
            for (int i = 0; i < count; i++)
            {
                var item = items[i];
                if (i == 0)
                {
                    item.IsMark = false;
                }
                else
                {
                    item.IsMark = true;
                }
            }
        }

        public override void SwitchCancel()
        {
            base.SwitchCancel();
            // Clearing fires the SourceItems handler, which sets HasSource to false and disables
            // cutting.
            SourceItems.Clear();
        }

        public void RefreshTrack(VideoItem trackItem)
        {
            SetCutEnabled();
            //重置时间线
            var sourceItemsDuration = SourceItems.Sum(o => o.InnerClipTime.Clip_duration / 1000000f);
            TotalDuration = Math.Max(InitTotalDuration, sourceItemsDuration);
            SetPreview();
            // After a 150 ms pause, thumbnails of every clip except trackItem are refreshed on the
            // UI thread through the dispatcher.
            Task.Factory.StartNew(() =>
            {
                System.Threading.Thread.Sleep(150);
                Application.Current.Dispatcher.Invoke(() =>
                {
                    SourceItems.ToList().ForEach(o =>
                    {
                        if (o != trackItem)
                        {
                            o.RefreshThumbnails();
                        }
                    });
                });
            });
        }

        private void SelectedItem_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {

            // An item-side SelectionTime change reloads the start and end fields; an IsStretch
            // change is mirrored here.
            if (e.PropertyName == "SelectionTime")
            {
                SetSelectionTime();
            }
            else if (e.PropertyName == "IsStretch")
            {
                IsStretch = selectedItem?.IsStretch ?? false;
            }

        }

        public void SetSelectItemTime()
        {
            if (selectedItem != null)
            {
                // Writes the selection back as milliseconds: start 5 s and end 12 s give
                // SetClipTime(5000, 7000), then the track is laid out again and a background
                // preview follows.
                double startTime = SelectionStartTime.TotalMilliseconds;
                double endTime = SelectionEndTime.TotalMilliseconds;
                selectedItem.SetClipTime(startTime, endTime - startTime);
                TrackHelper.Layout(SourceItems.ToList());
                SetPreviewInBackground();
            }
        }

        public void SetSelectionTime()
        {
            // End is set before start: the start setter clamps start to the end time, so with end
            // still zero the start would be forced down to zero.
            SelectionStartTime = TimeSpan.Zero;
            SelectionEndTime = TimeSpan.Zero;
            if (SelectedItem != null)
            {
                // Clip times are in microseconds: Start_time 5,000,000 and Clip_duration 7,000,000
                // give 5 s to 12 s.
                SelectionEndTime = TimeSpan.FromSeconds((SelectedItem.InnerClipTime.Start_time + SelectedItem.InnerClipTime.Clip_duration) / 1000000.0);
                SelectionStartTime = TimeSpan.FromSeconds(SelectedItem.InnerClipTime.Start_time / 1000000.0);
            }
        }

        private void SelectionStartTextChange()
        {
            // Clamps the start time on the UI thread: 0 when nothing is selected, otherwise into
            // the range 0 to SelectionEndTime; a corrected value re-enters the setter once.
            Application.Current?.Dispatcher?.Invoke(() =>
            {
                var start = SelectionStartTime.TotalSeconds;
                bool needChange = false;
                if (SelectedItem == null)
                {
                    if (start != 0)
                    {
                        start = 0;
                        needChange = true;
                    }
                }
                else
                {
                    var end = SelectionEndTime.TotalSeconds;
                    if (start > end)
                    {
                        start = end;
                        needChange = true;
                    }
                    else if (start < 0)
                    {
                        start = 0;
                        needChange = true;
                    }
                }

                if (needChange)
                {
                    SelectionStartTime = TimeSpan.FromSeconds(start);
                    RaisePropertyChanged("SelectionStartTime");
                }
            });
        }

        private void SelectionEndTextChange()
        {
            // Clamps the end time: 0 with no selection, otherwise no lower than the start and no
            // higher than the source length, so 50 s on a 40 s video becomes 40 s.
            Application.Current?.Dispatcher?.Invoke(() =>
            {
                var end = SelectionEndTime.TotalSeconds;
                bool needChange = false;
                if (SelectedItem == null)
                {
                    if (end != 0)
                    {
                        end = 0;
                        needChange = true;
                    }
                }
                else
                {
                    var start = SelectionStartTime.TotalSeconds;
                    if (end < start)
                    {
                        end = start;
                        needChange = true;
                    }
                    else if (end > SelectedItem.DescriptionBase.DurationValue.TotalSeconds)
                    {
                        end = SelectedItem.DescriptionBase.DurationValue.TotalSeconds;
                        needChange = true;
                    }
                }


                if (needChange)
                {
                    SelectionEndTime = TimeSpan.FromSeconds(end);
                    RaisePropertyChanged("SelectionEndTime");
                }
            });
        }

    }
}
