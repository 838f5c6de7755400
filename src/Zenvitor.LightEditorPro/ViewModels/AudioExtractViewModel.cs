/*
 * Extracts the audio track of one imported video to an MP3 file. ImportFile takes the first
 * imported item as the source, but only if it is a VideoItem, and records its path and pixel size.
 * It then starts a paused preview at position 0 and sets HasSource. The local and cloud exports
 * both clear IsChoosingExportFile and require the base-class check to pass. They then name the
 * output from the source file name, a localized label and a timestamp, and pass the single source
 * item to Export. Finally they re-preview at the player's current state and position.
 */
using System.Windows;
using System;
using System.IO;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using Zenvitor.LightEditorPro.Views;
using Zenvitor.LightEditorPro.Localization;
using System.Linq;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Ioc;
using Zenvitor.LightEditorPro.Services;
using GalaSoft.MvvmLight.Command;
using Zenvitor.LightEditorPro;
using System.Collections.Generic;
using System.Threading.Tasks;
using log4net;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class AudioExtractViewModel : VideoOperateViewModel
    {
        public AudioExtract HostControl { get; set; }

        /// <summary>
        /// Stays 0x0 until a video is imported.
        /// </summary>
        private Size sourceSize = new Size(0, 0);

        private VideoItem sourceItem;
        public VideoItem SourceItem
        {
            get
            {
                return sourceItem;
            }
            set
            {
                Set(() => this.SourceItem, ref sourceItem, value);
            }
        }

        public Size SourceSize
        {
            get
            {
                return sourceSize;
            }
            set
            {
                Set(() => this.SourceSize, ref sourceSize, value);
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
                Set(() => this.IsChoosingExportFile, ref isChoosingExportFile, value);
            }
        }

        /// <summary>
        /// Returns 0 whenever the player, its server or a loaded source is missing, so a preview
        /// built from it starts at the beginning.
        /// </summary>
        public double Progress
        {
            get
            {
                if (PlayerVM != null && PlayerVM.PlayerServer != null && this.HasSource)
                {
                    return PlayerVM.PlayerServer.Progress;
                }
                return 0;
            }
        }


        /// <summary>
        /// The cloud export writes straight into OutputCloudDir without asking the user for a path,
        /// and IsUpload marks the export as an upload.
        /// </summary>
        protected override async Task<bool> ExportCloudCommandImpl(object obj)
        {
            IsChoosingExportFile = false;
            if (!await base.ExportCloudCommandImpl(obj)) return false;

            IsUpload = true;
            // Example: for a source "clip.mp4" the name becomes
            // "clip-<label>-yyyyMMdd-HHmmss.mp3", using the local time at export.
            string outPath = Path.Combine(OutputCloudDir, Path.GetFileNameWithoutExtension(FilePath) + "-" + Localization.Localization.Get("AudioExtract") + "-" + DateTime.Now.ToString("yyyyMMdd-HHmmss") + ".mp3");
            // SourceItem must already be set by ImportFile, because its DescriptionBase supplies
            // the output size.
            Export(new List<VideoItem>() { SourceItem }, new Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height), outPath, Localization.Localization.Get("AudioExtract"));
            // Re-previews the source so the player keeps its state after the export starts.
            SetPreview();

            return true;
        }

        public override async Task ImportFile(List<TrackItem> videoItems)
        {
            await base.ImportFile(videoItems);
            // The "as" cast gives null for an audio-only item, so the method stops after the base
            // import without changing the source.
            VideoItem firstItem = videoItems.FirstOrDefault() as VideoItem;
            if (firstItem == null) return;
            FilePath = firstItem.DescriptionBase.FullPath;
            // MvvmLight's Set raises PropertyChanged only when the value differs. Resetting to 0x0
            // first makes the real size raise a notification even when the new video has the same
            // dimensions as the previous one.
            SourceSize = new Size(0, 0);
            SourceItem = firstItem;
            SourceSize = new Size(firstItem.DescriptionBase.Width, firstItem.DescriptionBase.Height);
            SetPreview(false, 0);
            HasSource = true;
        }

        protected override async Task<bool> ExportCommandImpl()
        {
            IsChoosingExportFile = false;
            if (!await base.ExportCommandImpl()) return false;

            IsUpload = false;
            string outPath = Path.Combine(OutputDir, Path.GetFileNameWithoutExtension(FilePath) + "-" + Localization.Localization.Get("AudioExtract") + "-" + DateTime.Now.ToString("yyyyMMdd-HHmmss") + ".mp3");
            // An empty result means the user cancelled the path choice, so nothing is exported.
            outPath = SetOutputFilePath(outPath);
            if (string.IsNullOrEmpty(outPath)) return false;

            Export(new List<VideoItem>() { SourceItem }, new Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height), outPath, Localization.Localization.Get("AudioExtract"));
            SetPreview();
            return true;
        }

        /// <summary>
        /// Refreshes the preview only when a source is loaded, because SetPreview needs SourceItem.
        /// </summary>
        protected override void DefaultCommandImpl(object obj)
        {
            base.DefaultCommandImpl(obj);
            if (this.HasSource)
            {
                this.SetPreview();
            }
        }

        /// <summary>
        /// Resumes the preview with the player's current play state and progress.
        /// </summary>
        public void SetPreview()
        {
            SetPreview((bool)PlayerVM?.PlayerServer?.Playing, this.Progress);
        }

        public void SetPreview(bool playing, double progress)
        {
            PlayerService.Preview(SourceItem, playing, progress, 1);
        }
    }
}
