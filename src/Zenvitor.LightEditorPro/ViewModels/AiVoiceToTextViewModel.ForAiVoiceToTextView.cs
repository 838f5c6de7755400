/*
 * Drives an AI speech-to-text screen. An imported media track is previewed and converted to a
 * subtitle list through VideoTextHelper.AutoToText. The list is then rendered as SRT or TXT text,
 * which can be copied to the clipboard or exported to a file. ImportFile sets the source and
 * preview; ConvertCommand pauses playback, passes the LimitText gate and runs VideoToText, which
 * refills SubtitleList and TextSource. Because SubtitleList is changed in place, HasSubtitle is
 * refreshed through TextSource notifications, and both are reset on re-import and cancel.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.SubtitleEdit;
using GalaSoft.MvvmLight.Command;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class AiVoiceToTextViewModel : VideoOperateViewModel
    {
        private bool isConverting = false;

        private TrackItem sourceItem;
        private List<SubtitleInfo> subtitleList;
        private string convertLang = "origin";
        /// <summary>
        /// These entries are compared literally: "origin" is mapped to an empty language in
        /// VideoToText, and the other entries are passed through unchanged.
        /// </summary>
        private List<string> convertLangs = new List<string>() { "origin","cn", "en" };
        private string exportType = "SRT";
        /// <summary>
        /// Each export type serves both as a switch key in VideoToText and ExportCommandImpl and as
        /// the output file extension.
        /// </summary>
        private List<string> exportTypes = new List<string>() { "SRT","TXT" };
        private string textSource = "";
        /// <summary>
        /// 音频信息
        /// </summary>
        public TrackItem SourceItem
        {
            get => sourceItem;
            set
            {
                Set("SourceItem", ref sourceItem, value);
            }
        }

        public List<SubtitleInfo> SubtitleList
        {
            get => subtitleList;
            set
            {
                Set("SubtitleList", ref subtitleList, value);
            }
        }

        public bool IsConverting
        {
            get => isConverting;
            set
            {
                Set("IsConverting", ref isConverting, value);
            }
        }

        /// <summary>
        /// This value is computed from the list, so it has no setter notification of its own;
        /// RaisePropertyChanged raises it whenever TextSource changes.
        /// </summary>
        public bool HasSubtitle
        {
            get
            {
                return SubtitleList != null && SubtitleList.Count > 0;
            }
        }
        public string ConvertLang
        {
            get => convertLang;
            set
            {
                Set("ConvertLang", ref convertLang, value);
            }
        }
        public List<string> ConvertLangs
        {
            get => convertLangs;
            set
            {
                Set("ConvertLangs", ref convertLangs, value);
            }
        }
        public string ExportType
        {
            get => exportType;
            set
            {
                Set("ExportType", ref exportType, value);
            }
        }
        public List<string> ExportTypes
        {
            get => exportTypes;
            set
            {
                Set("ExportTypes", ref exportTypes, value);
            }
        }
        public string TextSource
        {
            get => textSource;
            set
            {
                Set("TextSource", ref textSource, value);
            }
        }
        public double Progress
        {
            get
            {
                // Reports zero until a source is loaded and a player server exists, so bindings
                // never read an absent player.
                if (PlayerVM?.PlayerServer != null && HasSource)
                {
                    return PlayerVM.PlayerServer.Progress;
                }
                else return 0.0;
            }
        }
        /// <summary>
        /// 复制文字
        /// </summary>
        public ICommand CopyCommand
        {
            get;
            private set;
        }
        /// <summary>
        /// 开始转换
        /// </summary>
        public ICommand ConvertCommand
        {
            get;
            private set;
        }
        /// <summary>
        /// 重新导入
        /// </summary>
        public ICommand ReaddCommand
        {
            get;
            private set;
        }
        public AiVoiceToTextViewModel()
        {
            SubtitleList = new List<SubtitleInfo>();
            CopyCommand = new RelayCommand<object>(param => CopyCommandImpl(param));
            ConvertCommand = new RelayCommand<object>(param => ConvertCommandImpl(param));
            ReaddCommand = new RelayCommand<object>(param => ReaddCommandImpl(param));
        }
        public override async Task ImportFile(List<TrackItem> trackItems)
        {
            // The base import runs first; an empty list then returns early, leaving the previous
            // SourceItem and FilePath in place.
            await base.ImportFile(trackItems);
            var source = trackItems.FirstOrDefault();
            if (source == null)
            {
                return;
            }
            FilePath = source.DescriptionBase.FullPath;
            SourceItem = source;
            // Shows the new source paused at position zero before HasSource enables progress
            // reporting.
            SetPreview(false, 0);
            HasSource = true;
        }
        public async void VideoToText()
        {
            IsConverting = true;
            // For example, "en" is passed as "en", while "origin" becomes an empty string.
            var lang = ConvertLang == "origin" ? "" : ConvertLang;
            var subtitles = await VideoTextHelper.AutoToText(SourceItem, lang);
            // Old results are cleared even when the conversion returns null, which leaves an empty
            // list and empty text.
            SubtitleList.Clear();
            TextSource = "";
            if(subtitles != null)
            {
                SubtitleList.AddRange(subtitles);
                switch (ExportType)
                {
                    case "SRT":
                        TextSource = SubtitleCommon.GetSrtText(SubtitleList);
                        break;
                    case "TXT":
                        TextSource = SubtitleCommon.GetText(SubtitleList);
                        break;
                    default:
                        break;
                }
            }
            IsConverting = false;
        }
        protected override async Task<bool> ExportCommandImpl()
        {
            if (!await base.ExportCommandImpl())
            {
                return false;
            }
            // With FilePath "clip.mp4" and ExportType "TXT", this gives clip-'<localized
            // AIText>'-<yyyyMMdd-HHmmss>.TXT inside OutputDir.
            var outPath = Path.Combine(OutputDir, Path.GetFileNameWithoutExtension(FilePath) + "-'" + Localization.Localization.Get("AIText") +"'-" + System.DateTime.Now.ToString("yyyyMMdd-HHmmss") + "." + ExportType);
            outPath = SetOutputFilePath(outPath);
            //为空则取消导出
            if (string.IsNullOrEmpty(outPath)) return false;
            // ExportText receives SubtitleList rather than the rendered TextSource.
            switch (ExportType)
            {
                case "SRT":
                case "TXT":
                    ExportText(SubtitleList, outPath,Localization.Localization.Get("AIText"));
                    break;
                default:
                    break;
            }
            return true;
        }

        private void ConvertCommandImpl(object obj)
        {
            // Playback is paused first; conversion only starts when LimitText("AI") returns true.
            PlayerVM?.Pause();
            //添加限制
            if(LimitText("AI"))
            VideoToText();
        }
        private void CopyCommandImpl(object obj)
        {
            CopyToClipboard();
        }
        private async void ReaddCommandImpl(object obj)
        {
            // Only the first chosen path is used; an empty selection gives null, and then nothing
            // changes.
            var filePath = OpenVideoFileDialog(false).FirstOrDefault();
            if (!string.IsNullOrEmpty(filePath))
            {
                InDir = Path.GetDirectoryName(filePath);
                var videoItems = await GetVideoItems(new List<string>()
                {
                    filePath
                });
                if (videoItems.Count > 0)
                {
                    // The import task is not awaited, so the reset below runs without waiting for
                    // it to finish.
                    ImportFile(videoItems);
                }
                // Results from the previous source are dropped even when no video item was built.
                SubtitleList.Clear();
                TextSource = "";
            }
        }
 

        public override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
            // TextSource is assigned every time the list is refilled or cleared, which makes it
            // the trigger for re-reading HasSubtitle.
            switch (propertyName)
            {
                case "TextSource":
                    RaisePropertyChanged("HasSubtitle");
                    break;
                default:
                    break;
            }
        }
        public void CopyToClipboard()
        {
            // Copies the rendered text, so the clipboard format follows the ExportType chosen at
            // conversion time.
            Clipboard.SetText(TextSource);
            LoadToast(Localization.Localization.Get("CopySuccess"));
        }
        /// <summary>
        /// A missing PlayerVM or PlayerServer counts as not playing.
        /// </summary>
        public void SetPreview()
        {
            var playing = PlayerVM?.PlayerServer?.Playing;
            SetPreview(playing ?? false, 0);
        }
        public void SetPreview(bool playing, double progress)
        {
            PlayerService.Preview(SourceItem, playing, progress);
        }
        public override void SwitchCancel()
        {
            // After the base cancel, conversion results are discarded so that a later source
            // starts empty.
            base.SwitchCancel();
            SubtitleList.Clear();
            TextSource = "";
        }
    }
}
