/*
 * Undoable removal of a group of clips from the view model's SourceItems. The constructor
 * snapshots every current item's TrackLeft, so it has to be built before the clips are removed.
 * Undo adds the clips back and restores the saved positions, and both directions finish with
 * RefreshTrackValue.
 */
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.Media.Editing.Model;
using GuiLabs.Undo;
using System.Collections.Generic;
using System.Linq;

namespace Zenvitor.LightEditorPro.Undo
{
    class RemoveVideoItemAction : AbstractAction
    {
        internal List<VideoItem> VideoItems { get; set; }

        internal VideoSplitViewModel VM { get; set; }

        private Dictionary<VideoItem, double> TrackLeftMatchs { get; set; }

        public RemoveVideoItemAction(VideoSplitViewModel vM,List<VideoItem> videoItems)
        {
            VM = vM;
            VideoItems = videoItems;
            TrackLeftMatchs = new Dictionary<VideoItem, double>();
            VM.SourceItems.ToList().ForEach(item => 
            {
                TrackLeftMatchs.Add(item, item.TrackLeft);
            });
        }

        protected override void ExecuteCore()
        {
            // With nothing to remove, the refresh is skipped too.
            if (VM.SourceItems.Count == 0|| VideoItems.Count==0) return;

            VideoItems.ForEach(item =>
            {
                VM.SourceItems.Remove(item);
            });

            VM.RefreshTrackValue();
        }

        protected override void UnExecuteCore()
        {
            if (VM.SourceItems == null|| VideoItems == null) return;

            VideoItems.ForEach(item =>
            {
                VM.SourceItems.Add(item);
            });

            // Runs after the re-add so the restored clips also get their saved TrackLeft; items
            // not in the snapshot keep their current value.
            VM.SourceItems.ToList().ForEach(item =>
            {
                if (TrackLeftMatchs.ContainsKey(item))
                {
                    item.TrackLeft = TrackLeftMatchs[item];
                }
            });

            VM.RefreshTrackValue();
        }

    }
}
