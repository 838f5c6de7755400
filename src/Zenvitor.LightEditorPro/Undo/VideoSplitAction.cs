/*
 * Undoable split of one clip at Progress into OldItem, which stays on the left, and NewItem, which
 * is added to SourceItems on the right. Execute shortens OldItem and sizes NewItem from the old
 * right edge. Undo gives OldItem the sum of both widths back and removes NewItem. After either
 * direction, OldItem is the only selected item.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using GuiLabs.Undo;
using System.Linq;

namespace Zenvitor.LightEditorPro.Undo
{
    class VideoSplitAction : AbstractAction
    {
        internal VideoItem OldItem { get; set; }

        internal VideoItem NewItem { get; set; }

        internal VideoSplitViewModel VM { get; set; }

        internal double Progress { get; set; }

        public VideoSplitAction(VideoSplitViewModel vM,double progress, VideoItem oldItem, VideoItem newItem)
        {
            OldItem = oldItem;
            NewItem = newItem;
            VM = vM;
            Progress = progress;
        }

        protected override void ExecuteCore()
        {
            var selectionItem = OldItem;
            if (selectionItem == null || NewItem == null) return;
            // TrackLeft divided by FrameRate is compared with Progress. With FrameRate 25,
            // TrackLeft 50, TrackWidth 100 and Progress 4: the right edge is 150, OldItem gets (4
            // - 2) * 1000 = 2000 and NewItem gets (6 - 4) * 1000 = 2000.
            double rightSideOld = selectionItem.TrackLeft + selectionItem.TrackWidth;
            selectionItem.SetClipTime((Progress - selectionItem.TrackLeft / EditeOperate.Instance.FrameRate) * 1000);
            // Reads OldItem's width after SetClipTime, so the new clip starts where the shortened
            // clip ends.
            NewItem.TrackLeft = selectionItem.TrackLeft + selectionItem.TrackWidth;
            NewItem.SetClipTime((selectionItem.InnerClipTime.Start_time + selectionItem.InnerClipTime.Clip_duration) / 1000, (rightSideOld / EditeOperate.Instance.FrameRate - Progress) * 1000);

            VM.SourceItems.Add(NewItem);

            VM.SourceItems.Where(o => o.IsSelected).ToList().ForEach(o => o.IsSelected = false);

            NewItem.IsSelected = false;
            OldItem.IsSelected = true;
        }

        protected override void UnExecuteCore()
        {
            if (OldItem == null || NewItem == null) return;

            VM.SourceItems.Where(o => o.IsSelected).ToList().ForEach(o => o.IsSelected = false);

            // Converts the combined width back to the same thousandths scale that ExecuteCore
            // passes to SetClipTime.
            var outTime = (OldItem.TrackWidth + NewItem.TrackWidth)/EditeOperate.Instance.FrameRate*1000;
            OldItem.SetClipTime(outTime);
            OldItem.IsSelected = true;
            VM.SourceItems.Remove(NewItem);

            VM.ItemsView.Refresh();
            VM.SetPreview(false, VM.Progress);
        }
    }
}
