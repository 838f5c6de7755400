/*
 * Drives a single-file format conversion, for either a video or an audio track. Importing stores
 * the first item as SourceItem, resets CurrentFormatResolution to a default chosen by media kind,
 * and starts a paused preview at 0. The resolution command opens a shared format dialog preloaded
 * with the current choice and copies the result back. Export builds a time-stamped output name,
 * passes OutSize and the bit rate to ExportConvert, and refreshes the preview. Preview rebuilds
 * always go through the throttler rather than calling EditeOperate directly.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Extension;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.Profiles;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Services;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class VideoConvertViewModel : VideoOperateViewModel
    {
        /// <summary>
        /// Created with a 600 ms window in the constructor; both SetPreview overloads hand their
        /// work to it.
        /// </summary>
        Throttler throttler;

        #region 属性
        private TrackItem sourceItem;

        public TrackItem SourceItem
        {
            get { return sourceItem; }
            set { Set(nameof(SourceItem), ref sourceItem, value); }
        }

        private FormatResolution currentFormatResolution;

        public FormatResolution CurrentFormatResolution
        {
            get { return currentFormatResolution; }
            set { Set(nameof(CurrentFormatResolution), ref currentFormatResolution, value); }
        }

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
            // Returns 0 when there is no player or no imported source, so callers can pass it
            // straight into SetPreview without null checks.
            get
            {
                if (PlayerVM?.PlayerServer == null || !HasSource)
                {
                    return 0;
                }
                return PlayerVM.PlayerServer.Progress;
            }
        }

        public bool IsVideo
        {
            get
            {
                if (SourceItem == null)
                {
                    return false;
                }
                return SourceItem is VideoItem;
            }
        }

        public Size OutSize
        {
            // A width of 0 means "keep source resolution". For example, a 1280x720 choice yields
            // 1280x720, while the video default (0x0) on a 1920x1080 source yields 1920x1080. Only
            // Width is tested, so the fallback is decided by width alone.
            get
            {
                var size = new Size(CurrentFormatResolution?.Width ?? 0, CurrentFormatResolution?.Hight ?? 0);
                if (size.Width == 0)
                {
                    if (SourceItem == null)
                    {
                        // With no source the size stays 0x0.
                        return size;
                    }
                    size = new Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height);
                }
                return size;
            }
        }

        #endregion

        #region 命令
        public ICommand SetResolutionCommand { get; private set; }
        #endregion


        public VideoConvertViewModel()
        {
            throttler = new Throttler(TimeSpan.FromMilliseconds(600));
            SetResolutionCommand = new RelayCommand(SetResolutionCommandImpl);
        }

        /// <summary>
        /// Seeds the dialog differently by media kind: video passes the chosen size plus the source
        /// dimensions, audio passes quality and bit rate. Requires CurrentFormatResolution to be
        /// set, which SetDefault does on import.
        /// </summary>
        private void SetResolutionCommandImpl()
        {
            if (IsVideo)
            {
                ViewModelLocator.Instance.FormatSetingDialogVM.SetSelect(CurrentFormatResolution.Format, CurrentFormatResolution.Width, CurrentFormatResolution.Hight, (int)SourceItem.DescriptionBase.Width, (int)SourceItem.DescriptionBase.Height);
            }
            else
            {
                ViewModelLocator.Instance.FormatSetingDialogVM.SetSelectAudio(CurrentFormatResolution.Format, CurrentFormatResolution.AudioQulity, CurrentFormatResolution.AudioBitRate);
            }
            var showResult = FormatSetingDialogHelper.Show(ViewModelLocator.Instance.Main);
            // Proceeds only on an explicit true result; false or null leaves the current choice
            // untouched.
            if (showResult == true)
            {
                if (ViewModelLocator.Instance.FormatSetingDialogVM.SelectFormatResolution != null)
                {
                    // 复制属性
                    CurrentFormatResolution.Copy(ViewModelLocator.Instance.FormatSetingDialogVM.SelectFormatResolution);
                }
            }
        }

        protected override void DefaultCommandImpl(object obj)
        {
            base.DefaultCommandImpl(obj);
            // Resets the format choice after the base class has handled the default command.
            SetDefault();
        }

        public async override Task ImportFile(List<TrackItem> videoItems)
        {
            await base.ImportFile(videoItems);

            var firstItem = videoItems.FirstOrDefault();
            if (firstItem == null)
            {
                return;
            }
            // Only the first item is used; any extra items are ignored here.
            FilePath = firstItem.DescriptionBase.FullPath;
            SourceItem = firstItem;
            // OriginalTask becomes a ConvertTask rebuilt from the JSON text of Task, rather than a
            // reference to the same object.
            SourceItem.OriginalTask = SourceItem.Task.JsonToString().JsonFromString<ConvertTask>();
            // Must follow the SourceItem assignment because SetDefault branches on IsVideo, which
            // reads SourceItem.
            SetDefault();
            // The preview starts paused at position 0 for the new source.
            SetPreview(false, 0);
            HasSource = true;
        }

        protected async override Task<bool> ExportCommandImpl()
        {
            IsChoosingExportFile = false;

            bool result = await base.ExportCommandImpl();

            if (!result)
            {
                return false;
            }

            IsUpload = false;
            // The name is the source file name, the localized "videoConvert" label and a
            // yyyyMMdd-HHmmss timestamp, joined by hyphens, with the chosen extension, e.g.
            // "clip-<label>-<timestamp>.mp4".
            var outPath = Path.Combine(OutputDir, Path.GetFileNameWithoutExtension(FilePath) + "-"
                + Localization.Localization.Get("videoConvert") + "-"
                + DateTime.Now.ToString("yyyyMMdd-HHmmss") + "." + CurrentFormatResolution.Extension);

            outPath = SetOutputFilePath(outPath);
            // An empty path from SetOutputFilePath aborts the export and reports false.
            if (string.IsNullOrEmpty(outPath)) return false;

            if (IsVideo)
            {

                // Video passes -1 as the bit-rate argument; only the audio branch passes a real
                // AudioBitRate.
                ExportConvert(SourceItem as VideoItem, OutSize, outPath, Localization.Localization.Get("videoConvert"), -1);
            }
            else
            {
                ExportConvert(SourceItem as AudioItem, OutSize, outPath, Localization.Localization.Get("videoConvert"), CurrentFormatResolution.AudioBitRate);
            }
            // Rebuilds the preview keeping the current play state and progress.
            SetPreview();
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
            // Unlike local export, the cloud path goes straight into OutputCloudDir and is not
            // passed through SetOutputFilePath.
            var outPath = Path.Combine(OutputCloudDir, Path.GetFileNameWithoutExtension(FilePath) + "-"
                + Localization.Localization.Get("videoConvert") + "-"
                + DateTime.Now.ToString("yyyyMMdd-HHmmss") + "." + CurrentFormatResolution.Extension);

            if (IsVideo)
            {
                ExportConvert(SourceItem as VideoItem, OutSize, outPath, Localization.Localization.Get("videoConvert"), -1);
            }
            else
            {
                ExportConvert(SourceItem as AudioItem, OutSize, outPath, Localization.Localization.Get("videoConvert"), CurrentFormatResolution.AudioBitRate);
            }
            SetPreview();
            return true;
        }

        /// <summary>
        /// 设置为默认值
        /// </summary>
        public void SetDefault()
        {
            // Replaces the object each time, so any choice made earlier in the dialog is
            // discarded.
            CurrentFormatResolution = new FormatResolution();
            if (IsVideo)
            {
                CurrentFormatResolution.Format = "MP4";
                CurrentFormatResolution.Type = 0;
                CurrentFormatResolution.Extension = "mp4";
                // Zero width and height make OutSize fall back to the source dimensions.
                CurrentFormatResolution.Width = 0;
                currentFormatResolution.Hight = 0;
                currentFormatResolution.DisplayName = "MP4-" + Lang.Get("sourceFileResolution");
            }
            else
            {
                // Audio defaults to the MP3 entry of the shared format table and its setting with
                // AudioQulity 1, and copies size, bit rate and display name from it.
                var firstFormat = ConvertFormatOperate.FormatResolutionSettings
                    .FirstOrDefault(o => o.Format == "MP3");

                var resSetting = firstFormat.ResolutionSettings.FirstOrDefault(o => o.AudioQulity == 1);

                CurrentFormatResolution.Extension = firstFormat.Extension;
                CurrentFormatResolution.Format = firstFormat.Format;
                CurrentFormatResolution.AudioQulity = resSetting.AudioQulity;
                CurrentFormatResolution.AudioBitRate = resSetting.AudioBitRate;
                CurrentFormatResolution.Width = resSetting.Width;
                CurrentFormatResolution.Hight = resSetting.Hight;
                CurrentFormatResolution.DisplayName = firstFormat.Format + "-" + resSetting.DisplayName;
            }
        }

        public void SetPreview()
        {
            var playing = PlayerVM?.PlayerServer?.Playing;
            // Keeps the current play state; without a player it previews paused at the position
            // Progress reports.
            SetPreview(playing ?? false, Progress);
        }

        public void SetPreview(bool playing, double progress)
        {
            // The rebuild is queued through the throttler, not run inline, so the checks inside
            // see state as of when the action executes.
            throttler.Throttle(() =>
            {
                if (SourceItem == null)
                {
                    // With no source the preview is cleared rather than left showing an old item.
                    EditeOperate.Instance.PreviewEmpty();
                    return;
                }
                if (IsVideo)
                {
                    EditeOperate.Instance.Preview(new List<VideoItem>() { SourceItem as VideoItem }, OutSize, playing, progress);
                }
                else
                {
                    EditeOperate.Instance.Preview(new List<AudioItem>() { SourceItem as AudioItem }, playing, progress);
                }
            });
        }
    }
}
