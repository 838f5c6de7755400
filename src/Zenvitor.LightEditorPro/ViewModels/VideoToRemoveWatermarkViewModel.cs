/*
 * Backs a watermark-removal screen that previews and exports one source video. ImportFile keeps
 * the first imported VideoItem, records its path and pixel size, fits it to the host player,
 * applies defaults through the SetDefault delegate, and previews from the start. Both export
 * commands run the base check first, then call SetMosaicPara to load mosaic settings into the
 * source item, build a timestamped .mp4 name and export at the source's own size. SetPreview
 * always resets the item's crop to the full frame and its angle to zero before handing the item to
 * PlayerService.
 */
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Views;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class VideoToRemoveWatermarkViewModel : VideoOperateViewModel
    {
        #region Properties
        public VideoToRemoveWatermark HostControl
        {
            get;
            set;
        }
        /// <summary>
        /// Both delegates are invoked without a null check, so the owner must assign them before
        /// any import, reset or export.
        /// </summary>
        public Action SetDefault;
        public Action SetMosaicPara;

        private VideoItem sourceItem;
        public VideoItem SourceItem
        {
            get
            {
                return sourceItem;
            }
            set
            {
                Set(ref sourceItem, value);
            }
        }
        private Size sourceSize = new Size(0, 0);
        public Size SourceSize
        {
            get
            {
                return sourceSize;
            }
            set
            {
                Set(ref sourceSize, value);
            }
        }

        private Rect cropRect = new Rect(0, 0, 194, 194);
        public Rect CropRect
        {
            get
            {
                return cropRect;
            }
            set
            {
                Set(ref cropRect, value);
            }
        }

        private Rect initCropRect = new Rect(0, 0, 194, 194);
        public Rect InitCropRect
        {
            get
            {
                return initCropRect;
            }
            set
            {
                Set(ref initCropRect, value);
            }
        }

        private double scalingRatio = 1;
        public double ScalingRatio
        {
            get
            {
                return scalingRatio;
            }
            set
            {
                Set(ref scalingRatio, value);
            }
        }
        private bool isChoosingExportFile = false;
        public bool IsChoosingExportFile
        {
            get
            {
                return isChoosingExportFile;
            }
            set
            {
                Set(ref isChoosingExportFile, value);
            }
        }
        /// <summary>
        /// Falls back to 0 when the player, its server or a loaded source is missing.
        /// </summary>
        public double Progress => PlayerVM?.PlayerServer != null && HasSource ? PlayerVM.PlayerServer.Progress : 0;
        #endregion

        public ICommand AddMarkCommand { get; private set; }

        public VideoToRemoveWatermarkViewModel()
        {
            AddMarkCommand = new RelayCommand(() => AddMarkCommandImpl());
        }

        private void AddMarkCommandImpl()
        {

        }

        protected async override Task<bool> ExportCloudCommandImpl(object obj)
        {
            // Cleared before the base check so the flag resets even when the base declines the
            // export.
            IsChoosingExportFile = false;
            if (!(await base.ExportCloudCommandImpl(obj)))
            {
                return false;
            }
            // Runs before Export so SourceItem carries the current mosaic settings into the
            // exported file.
            SetMosaicPara();
            IsUpload = true;
            // The name is the input file name without its extension, the localized label and a
            // yyyyMMdd-HHmmss timestamp, always ending in .mp4.
            string outPath = System.IO.Path.Combine(OutputCloudDir, System.IO.Path.GetFileNameWithoutExtension(FilePath) + "-" + Localization.Localization.Get("RemoveBackGroundText") + "-" + System.DateTime.Now.ToString("yyyyMMdd-HHmmss") + ".mp4");
            // The output size is the source's own width and height, so the video is not rescaled.
            Export(new List<VideoItem>() { SourceItem }, 
                new Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height), 
                outPath, 
                Localization.Localization.Get("RemoveBackGroundText"));
            // Restores the preview, keeping the player's current playing state and progress.
            SetPreview();
            return true;
        }
        public override async Task ImportFile(List<TrackItem> videoItems)
        {
            await base.ImportFile(videoItems);
            // An empty list, or a first item that is not a VideoItem, returns after the base
            // import and leaves HasSource unchanged.
            var firstItem = videoItems.FirstOrDefault() as VideoItem;
            if (firstItem == null)
            {
                return;
            }
            FilePath = firstItem.DescriptionBase.FullPath;
            // MvvmLight's Set raises a change only when the value differs, so passing through zero
            // makes a re-import of a same-sized video still notify bindings, unless its size is
            // itself zero.
            SourceSize = new Size(0, 0);
            SourceItem = firstItem;
            SourceSize = new Size(firstItem.DescriptionBase.Width, firstItem.DescriptionBase.Height);
            // Needs SourceItem and SourceSize set above, since it reads both.
            SetZoomRatio();
            SetDefault();
            SetPreview(false, 0);
            HasSource = true;
        }
        protected async override Task<bool> ExportCommandImpl()
        {
            IsChoosingExportFile = false;
            if (!(await base.ExportCommandImpl()))
            {
                return false;
            }
            IsUpload = false;
            SetMosaicPara();
            // Read after SetMosaicPara, so it counts the rectangles just applied.
            exportStr = SourceItem.MosaicRects.Count.ToString();
            var outPath = System.IO.Path.Combine(OutputDir, System.IO.Path.GetFileNameWithoutExtension(FilePath) + "-" + Localization.Localization.Get("RemoveBackGroundText") + "-" + System.DateTime.Now.ToString("yyyyMMdd-HHmmss") + ".mp4");
            outPath = SetOutputFilePath(outPath);
            // An empty or null path from SetOutputFilePath stops the export and reports failure.
            if (string.IsNullOrEmpty(outPath))return false;
            Export(new List<VideoItem>() { SourceItem }, 
                new Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height), 
                outPath, 
                Localization.Localization.Get("RemoveBackGroundText"));
            SetPreview();
            return true;
        }
        protected override void DefaultCommandImpl(object obj)
        {
            base.DefaultCommandImpl(obj);
            SetDefault();
            // Without a loaded source there is nothing to preview, so only the defaults are
            // applied.
            if (HasSource)
            {
                SetPreview();
            }
        }
        public void SetZoomRatio()
        {
            if (SourceItem != null && HostControl != null)
            {
                // Picks the smaller ratio so the whole frame fits; a 960x540 player and a
                // 1080x1920 source give min(0.889, 0.281) = 0.281.
                ScalingRatio = Math.Min(HostControl.HostPlayer.ActualWidth / SourceSize.Width, HostControl.HostPlayer.ActualHeight / SourceSize.Height);
            }
        }
        public void SetPreview()
        {
            // A missing player or server counts as not playing; Progress already falls back to
            // 0 in that case.
            bool playing = (PlayerVM?.PlayerServer?.Playing) == true;
            SetPreview(playing, Progress);
        }
        public void SetPreview(bool playing, double progress)
        {
            SetPara();
            PlayerService.Preview(SourceItem, playing, progress);
        }
        public void SetPara()
        {
            if (SourceItem == null)
            {
                return;
            }
            // The crop always covers the whole source frame, replacing any earlier crop on the
            // item.
            SourceItem.CropRect = new Rect(0, 0, SourceSize.Width, SourceSize.Height);
            SourceItem.Angle = 0;
        }
    }
}
