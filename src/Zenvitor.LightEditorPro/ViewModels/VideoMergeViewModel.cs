/*
 * Manages a list of video clips to be joined into one file, kept in order by each clip's TrackLeft
 * value. SourceItems is a plain List wrapped by ItemsView, a default collection view sorted
 * ascending by TrackLeft. Because the list raises no change events, every mutation is followed by
 * ItemsView.Refresh. Import appends clips after the current maximum TrackLeft, replace inherits
 * the old clip's value, and drag-and-drop gives the moved clip a half-step value before
 * renumbering. Export renumbers all clips 1..n in view order, then merges them at the first clip's
 * size. Preview rebuilds go through a 600 ms throttler.
 */
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Extension;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.Profiles;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Services;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class VideoMergeViewModel : VideoOperateViewModel
    {
        Throttler throttler;

        #region 属性
        /// <summary>
        /// Default view over SourceItems. Its sort by TrackLeft is what defines clip order for
        /// OrderItems, export and seeking.
        /// </summary>
        public ICollectionView ItemsView { get; set; }

        /// <summary>
        /// 原始视频
        /// </summary>
        private List<VideoItem> sourceItems;

        /// <summary>
        /// Underlying storage in insertion order, not play order. Use OrderItems when order
        /// matters.
        /// </summary>
        public List<VideoItem> SourceItems
        {
            get { return sourceItems; }
            set { Set(nameof(SourceItems), ref sourceItems, value); }
        }

        /// <summary>
        /// Set by SetDownMark and consumed and cleared by DragOrder.
        /// </summary>
        private VideoItem dragItem;
        /// <summary>
        /// 拖动项
        /// </summary>
        public VideoItem DragItem
        {
            get { return dragItem; }
            set { Set(nameof(DragItem), ref dragItem, value); }
        }

        /// <summary>
        /// Set by SetDragMark. Whether it is the left or right marker is read back from its IsMark
        /// flag in DragOrder.
        /// </summary>
        private VideoItem dragFinalItem;
        /// <summary>
        /// 拖动到的最终项
        /// </summary>
        public VideoItem DragFinalItem
        {
            get { return dragFinalItem; }
            set { Set(nameof(DragFinalItem), ref dragFinalItem, value); }
        }


        private bool isDraging;

        /// <summary>
        /// 是否正在拖动
        /// </summary>
        public bool IsDraging
        {
            get { return isDraging; }
            set { Set(nameof(IsDraging), ref isDraging, value); }
        }
        
        public List<VideoItem> OrderItems
        {
            // Builds a new list on each call by enumerating the sorted view, so it reflects
            // TrackLeft order only as of the last Refresh.
            get
            {
                return (ItemsView as ListCollectionView).Cast<VideoItem>().ToList();
            }
        }

        private string outFormat = "mp4";

        public string OutFormat
        {
            get { return outFormat; }
            set {
                Set(nameof(OutFormat), ref outFormat, value);
            }
        }

        /// <summary>
        /// Filled once in the constructor with the extensions of all video formats except gif.
        /// </summary>
        public List<string> OutFormats { get; set; }
    
        private bool isChoosingExportFile = false;

        // 是否选择输出文件
        public bool IsChoosingExportFile
        {
            get => isChoosingExportFile;
            set
            {
                Set(nameof(IsChoosingExportFile), ref isChoosingExportFile, value);
            }
        }
        /// <summary>
        /// 播放进度
        /// </summary>
        public double Progress
        {
            get
            {
                if (PlayerVM?.PlayerServer == null || !HasSource)
                {
                    return 0;
                }
                return PlayerVM.PlayerServer.Progress;
            }
        }
        #endregion

        #region 命令
        public ICommand ClearCommand { get; private set; }

        public ICommand DeleteCommand { get; private set; }

        public ICommand PlayCommand { get; private set; }

        public ICommand ReplaceCommand { get; private set; }
        #endregion


        public VideoMergeViewModel()
        {
            throttler = new Throttler(TimeSpan.FromMilliseconds(600));

            OutFormats = EditeOperate.Instance.FormatInfos.Where(o => o.FormatType == FormatType.Video
            && o.Extension != "gif")
                .Select(o => o.Extension).ToList();

            SourceItems = new List<VideoItem>();
            // The view wraps this exact list instance, so SourceItems must be mutated in place,
            // not reassigned, or the view stops tracking it.
            ItemsView = CollectionViewSource.GetDefaultView(SourceItems);
            ItemsView.CollectionChanged += (s, e) =>
            {
                // HasSource is updated only when the view raises CollectionChanged, which the
                // Refresh calls after each list change trigger.
                HasSource = SourceItems.Count > 0;
            };

            ItemsView.SortDescriptions.Add(new SortDescription(nameof(VideoItem.TrackLeft), ListSortDirection.Ascending));

            ClearCommand = new RelayCommand<object>(param => ClearCommandImpl(param));
            DeleteCommand = new RelayCommand<object>(param => DeleteCommandImpl(param));
            PlayCommand = new RelayCommand<object>(param => PlayCommandImpl(param));
            ReplaceCommand = new RelayCommand<object>(param => ReplaceCommandImpl(param));
        }

        /// <summary>
        /// Every property change passes through here. Only a change of OutFormat triggers the extra
        /// helper call with ("click", "main", "format").
        /// </summary>
        public override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
            switch (propertyName) {
                case nameof(OutFormat):
                    WpsBehaviorHelper.VideotoolsPageButton("click", "main", "format");
                    break;
                default:
                    break;
            }
        }

        public async override Task ImportFile(List<TrackItem> videoItems)
        {
            await base.ImportFile(videoItems);
            // An empty import returns before any thumbnail, numbering or preview work.
            if (videoItems.Count == 0)
            {
                return;
            }
            // Worked example: with clips at TrackLeft 1, 2 and 3, two imported clips get 4 and 5;
            // into an empty list the first gets 1.
            videoItems.ForEach(item =>
            {
                // Thumbnails are written under the "Cover" folder of App.TempDir.
                item.DescriptionBase.SetThumbnail(Path.Combine(App.TempDir, "Cover"));
                // New items go to the end: each new one gets one more than the highest TrackLeft
                // already present, and that highest value rises as each is added.
                item.TrackLeft = (SourceItems.Count == 0 ? 0 : SourceItems.Max(o => o.TrackLeft)) + 1;
                SourceItems.Add(item as VideoItem);
            });
            // Needed so the view re-sorts and raises CollectionChanged, which updates HasSource.
            ItemsView.Refresh();
            SetPreview(false, 0);
        }

        protected async override Task<bool> ExportCommandImpl()
        {
            if (!await base.ExportCommandImpl())
            {
                return false;
            }
            PlayerService.SetPlaying(1);
            IsUpload = false;
            var index = 1;
            // Normalizes TrackLeft to 1..n in current view order. Fractional values or gaps, e.g.
            // 1, 3, 4 after a delete, become 1, 2, 3.
            foreach (var item in OrderItems)
            {
                item.TrackLeft = index++;
            }
            // exportStr records the clip count as text.
            exportStr = OrderItems.Count.ToString();
            var firstVideo = OrderItems.FirstOrDefault();
            // Output is named after the first clip in play order, with the localized "MergeFile"
            // label, a yyyyMMdd-HHmmss timestamp and the selected OutFormat extension.
            var outPath = Path.Combine(OutputDir, Path.GetFileNameWithoutExtension(firstVideo.DescriptionBase.FullPath) + "-"
            + Localization.Localization.Get("MergeFile") + "-"
            + DateTime.Now.ToString("yyyyMMdd-HHmmss") + "." + OutFormat);

            outPath = SetOutputFilePath(outPath);
            if (string.IsNullOrEmpty(outPath)) return false;

            // The merged output uses the first clip's width and height, whatever the other clips'
            // sizes.
            Export(OrderItems, new Size(firstVideo.DescriptionBase.Width, firstVideo.DescriptionBase.Height), outPath, Localization.Localization.Get("MergeFile"));
            SetPreview(false, 0);
            return true;
        }

        protected async override Task<bool> ExportCloudCommandImpl(object obj)
        {
            IsChoosingExportFile = false;

            bool result = await base.ExportCloudCommandImpl(obj);

            if (!result)
            {
                return false;
            }

            IsUpload = true;
            var index = 1;
            foreach (var item in OrderItems)
            {
                item.TrackLeft = index++;
            }
            exportStr = OrderItems.Count.ToString();
            var firstVideo = OrderItems.FirstOrDefault();
            // The cloud path is written into OutputCloudDir without going through
            // SetOutputFilePath.
            var outPath = Path.Combine(OutputCloudDir, Path.GetFileNameWithoutExtension(firstVideo.DescriptionBase.FullPath) + "-"
            + Localization.Localization.Get("MergeFile") + "-"
            + DateTime.Now.ToString("yyyyMMdd-HHmmss") + "." + OutFormat);

            Export(OrderItems, new Size(firstVideo.DescriptionBase.Width, firstVideo.DescriptionBase.Height), outPath, Localization.Localization.Get("MergeFile"));
            SetPreview(false, 0);
            return true;
        }

        private void ClearCommandImpl(object obj)
        {
            // An empty list returns early, so the helper call and preview reset only happen when
            // something is cleared.
            if (SourceItems.Count == 0)
            {
                return;
            }
            WpsBehaviorHelper.VideotoolsPageButton("click", "main", "reset");
            SourceItems.Clear();
            ItemsView.Refresh();
            var playing = PlayerVM?.PlayerServer?.Playing;
            // Keeps the play state but resets progress to 0, since the old position no longer fits
            // the emptied timeline.
            SetPreview(playing ?? false, 0);
        }

        private void DeleteCommandImpl(object obj)
        {
            // Parameters that are not a VideoItem are ignored.
            if (obj is VideoItem)
            {
                SourceItems.Remove(obj as VideoItem);
                ItemsView.Refresh();
                var playing = PlayerVM?.PlayerServer?.Playing;
                // Progress restarts at 0 because removing a clip shifts every later clip's start
                // time.
                SetPreview(playing ?? false, 0);
                WpsBehaviorHelper.VideotoolsPageButton("click", "main", "delete");
            }
        }

        private void PlayCommandImpl(object obj)
        {
            double progress = 0;
            var player = obj as VideoItem;
            // The seek target is the summed duration of all clips before this one in play order.
            // For clips of 10 s, 20 s and 5 s, playing the third seeks to 30 s. Index 0 seeks to
            // 0, and an item not in the list gives Take(-1), which is empty, so it also seeks to
            // 0.
            var index = OrderItems.IndexOf(player);

            if (index != 0)
            {
                var beforeItem = OrderItems.Take(index);
                progress = beforeItem.Sum(v => v.DescriptionBase.DurationValue.TotalSeconds);
            }
            SeekTo(progress);
        }

        private async void ReplaceCommandImpl(object obj)
        {
            var replaceItem = obj as VideoItem;
            if (replaceItem != null)
            {
                WpsBehaviorHelper.VideotoolsPageButton("click", "main", "repalce");
                // Only the first selected path is used. A cancelled dialog with no path leaves the
                // list unchanged.
                var filePath = OpenVideoFileDialog(false).FirstOrDefault();
                if (!string.IsNullOrEmpty(filePath))
                {
                    // Updates InDir and FilePath before loading, so they change even if loading
                    // then fails.
                    InDir = Path.GetDirectoryName(filePath);
                    FilePath = filePath;
                    var videoItems = await GetVideoItems(new List<string>() { filePath });
                    if (videoItems.Count == 0)
                    {
                        ImportFileFail();
                        return;
                    }
                    var videoItem = videoItems.FirstOrDefault() as VideoItem;
                    videoItem.DescriptionBase.SetThumbnail(Path.Combine(App.TempDir, "Cover"));
                    // Taking the old clip's TrackLeft lets the replacement land in the same
                    // position once the view re-sorts.
                    videoItem.TrackLeft = replaceItem.TrackLeft;
                    // Remove-then-add puts the new clip at the end of SourceItems, but Refresh
                    // restores its place in view order.
                    SourceItems.Remove(replaceItem);
                    SourceItems.Add(videoItem);
                    ItemsView.Refresh();
                    SetPreview();
                }
            }
        }

        /// <summary>
        ///  设置拖动目标对象
        /// </summary>
        /// <param name="videoItem"></param>
        /// <param name="isLeftMark">是否左边标记</param>
        public void SetDragMark(VideoItem videoItem, bool isLeftMark = false)
        {
            DragFinalItem = videoItem;
            // Clears every clip's left and right markers first, so at most one marker is shown.
            // Passing null just clears them.
            SourceItems.ForEach(o =>
            {
                o.IsMark = false;
                o.IsRightMark = false;
            });
            if (videoItem != null)
            {
                if (isLeftMark)
                {
                    // IsMark marks the left side. DragOrder reads it to insert the dragged clip
                    // before this target rather than after.
                    videoItem.IsMark = true;
                }
                else
                {
                    videoItem.IsRightMark = true;
                }
            }
        }

        /// <summary>
        /// 设置拖动对象
        /// </summary>
        /// <param name="videoItem"></param>
        public void SetDownMark(VideoItem videoItem)
        {
            DragItem = videoItem;
            // At most one clip carries IsDownMark, the one currently being dragged.
            SourceItems.ForEach(o => o.IsDownMark = false);
            if (videoItem != null)
            {
                videoItem.IsDownMark = true;
            }
        }

        // 预览视频
        public void SetPreview()
        {
            var playing = PlayerVM?.PlayerServer?.Playing;
            SetPreview(playing ?? false, Progress);
        }

        public void SetPreview(bool playing, double progress)
        {
            throttler.Throttle(() =>
            {
                if (SourceItems.Count == 0)
                {
                    EditeOperate.Instance.PreviewEmpty();
                    return;
                }
                // The preview size is taken from the first clip in play order, while SourceItems
                // itself is passed in storage order.
                var size = OrderItems.FirstOrDefault().PixelSize;
                EditeOperate.Instance.Preview(SourceItems, size, playing, progress);
            });
        }

        public override void SwitchCancel()
        {
            base.SwitchCancel();
            // The list is emptied after the base cancel logic, and Refresh then updates HasSource.
            SourceItems.Clear();
            ItemsView.Refresh();
        }

        /// <summary>
        /// 拖动排序
       /// </summary>
        public void DragOrder()
        {
            // Does nothing unless both a dragged clip and a drop target are set. When it does run,
            // both are cleared at the end even if no move happens.
            if (DragFinalItem != null && DragItem != null)
            {
                var canMove = true;
                double trackLeft = 0;
                var orderItems = OrderItems.ToList();
                var count = orderItems.Count();
                var dragFinalIndex = orderItems.IndexOf(DragFinalItem);

                if (DragFinalItem.IsMark)
                {
                    // Dropping on the left side of the clip right after the dragged one would not
                    // change the order, so the move is skipped. The right-side branch below does
                    // the same for the clip right before it.
                    if (dragFinalIndex != 0 && orderItems[dragFinalIndex - 1] == DragItem)
                    {
                        canMove = false;
                    }
                    // A half step places the clip between neighbours whose values are whole
                    // numbers. Worked example: A1, B2, C3, D4 with D dropped on C's left gives D
                    // 2.5, sorting to A, B, D, C.
                    trackLeft = DragFinalItem.TrackLeft - 0.5;
                }
                else
                {
                    if (dragFinalIndex != count - 1 && orderItems[dragFinalIndex + 1] == DragItem)
                    {
                        canMove = false;
                    }
                    trackLeft = DragFinalItem.TrackLeft + 0.5;
                }

                if (canMove)
                {
                    DragItem.TrackLeft = trackLeft;
                    var index = 1;
                    // 按TrackLeft排序
                    OrderItems.OrderBy(o => o.TrackLeft).ToList().ForEach(o =>
                    {
                        o.TrackLeft = index;
                        index++;
                    });
                    // Refresh re-sorts the view by the renumbered values, so OrderItems and
                    // preview size follow the new order.
                    ItemsView.Refresh();
                    var playing = PlayerVM?.PlayerServer?.Playing;
                    // After renumbering, the current playback progress is passed to the preview.
                    SetPreview(playing ?? false, Progress);
                }
                DragFinalItem = null;
                DragItem = null;
            }
        }
    }
}
