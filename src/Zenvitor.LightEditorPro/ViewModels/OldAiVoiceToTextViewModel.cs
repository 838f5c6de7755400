/*
 * Backs a speech-to-text screen. ImportFile takes the first imported track of any media type as
 * SourceItem and previews it paused at 0. TextSource holds the text shown and copied, and
 * SubtitleList holds the segments that are exported. Export builds a file name using ExportType as
 * its extension and passes SubtitleList to ExportText. ReaddCommand swaps the source through a
 * file dialog, and both it and SwitchCancel clear the list and the text together. Because
 * HasSubtitle has no backing field, the RaisePropertyChanged override raises its notification
 * whenever TextSource changes.
 */
using GalaSoft.MvvmLight;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Zenvitor.Media.Editing.Model;
using System.Windows.Threading;
using System;
using System.IO;
using Zenvitor.Media.Editing;
using Zenvitor.CommUtilities.Services.Oss;
using Zenvitor.LightEditorPro.Localization;
using log4net;
using System.Windows;
using Zenvitor.LightEditorPro.Services;
using System.Windows.Input;
using Zenvitor.CommUtilities.Services.Oss.Models;
using System.Xaml.Permissions;
using GalaSoft.MvvmLight.Command;
using GuiLabs.Undo;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class OldAiVoiceToTextViewModel : VideoOperateViewModel
    {
        private TrackItem sourceItem;
        public TrackItem SourceItem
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

        private List<SubtitleInfo> subtitleList;
        public List<SubtitleInfo> SubtitleList
        {
            get
            {
                return subtitleList;
            }
            set
            {
                Set(() => this.SubtitleList, ref subtitleList, value);
            }
        }

        private bool isConverting = false;
        public bool IsConverting
        {
            get
            {
                return isConverting;
            }
            set
            {
                Set(() => this.IsConverting, ref isConverting, value);
            }
        }

        /// <summary>
        /// Computed from SubtitleList; the UI hears about changes only through the override below.
        /// </summary>
        public bool HasSubtitle
        {
            get
            {
                return SubtitleList != null && SubtitleList.Count > 0;
            }
        }

        /// <summary>
        /// The default is "origin", one of the values listed in ConvertLangs.
        /// </summary>
        private string convertLang = "origin";
        public string ConvertLang
        {
            get
            {
                return convertLang;
            }
            set
            {
                Set(() => this.ConvertLang, ref convertLang, value);
            }
        }

        private List<string> convertLangs = new List<string>() { "origin", "cn", "en" };
        public List<string> ConvertLangs
        {
            get
            {
                return convertLangs;
            }
            set
            {
                Set(() => this.ConvertLangs, ref convertLangs, value);
            }
        }

        /// <summary>
        /// Used as the file extension exactly as written, so "SRT" gives a ".SRT" file.
        /// </summary>
        private string exportType = "SRT";
        public string ExportType
        {
            get
            {
                return exportType;
            }
            set
            {
                Set(() => this.ExportType, ref exportType, value);
            }
        }

        private List<string> exportTypes = new List<string>() { "SRT", "TXT" };
        public List<string> ExportTypes
        {
            get
            {
                return exportTypes;
            }
            set
            {
                Set(() => this.ExportTypes, ref exportTypes, value);
            }
        }


        private string textSource = "";
        public string TextSource
        {
            get
            {
                return textSource;
            }
            set
            {
                Set(() => this.TextSource, ref textSource, value);
            }
        }

        /// <summary>
        /// Every notification passes through here. The nested HasSubtitle notification re-enters
        /// this method and hits the default case, so it does not loop.
        /// </summary>
        public override void RaisePropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
            switch (propertyName)
            {
                case "TextSource":
                    RaisePropertyChanged("HasSubtitle");
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Returns 0 unless a player, its server and a loaded source are all present.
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

        public ICommand CopyCommand { get; private set; }
        public ICommand ConvertCommand { get; private set; }
        public ICommand ReaddCommand { get; private set; }


        public OldAiVoiceToTextViewModel()
        {
            // Starts as an empty list rather than null, so the Clear calls in ReaddCommandImpl and
            // SwitchCancel work before any text exists.
            SubtitleList = new List<SubtitleInfo>();
            CopyCommand = new RelayCommand<object>(param => this.CopyCommandImpl(param));
            ConvertCommand = new RelayCommand<object>(param => this.ConvertCommandImpl(param));
            ReaddCommand = new RelayCommand<object>(param => this.ReaddCommandImpl(param));
        }

        public override async Task ImportFile(List<TrackItem> trackItems)
        {
            await base.ImportFile(trackItems);
            // Unlike the audio-extract screen, any track type is accepted as the source.
            TrackItem firstItem = trackItems.FirstOrDefault();
            if (firstItem == null) return;
            FilePath = firstItem.DescriptionBase.FullPath;
            SourceItem = firstItem;
            SetPreview(false, 0);
            HasSource = true;
        }

        private void ChatProcess_ProgressCallBack(int pogress)
        {
            var a = pogress;
        }

        private void Aiprocess_ProgressCallBack(int pogress)
        {
            var a = pogress;
        }

        protected override async Task<bool> ExportCommandImpl()
        {
            if (!await base.ExportCommandImpl()) return false;
            // Example: "clip.mp4" with ExportType "TXT" becomes
            // "clip-'<label>'-yyyyMMdd-HHmmss.TXT", with single quotes around the localized label.
            string outPath = Path.Combine(OutputDir, Path.GetFileNameWithoutExtension(FilePath) + "-'" + Localization.Localization.Get("AIText") + "'-" + DateTime.Now.ToString("yyyyMMdd-HHmmss") + "." + ExportType);
            outPath = SetOutputFilePath(outPath);
            if (string.IsNullOrEmpty(outPath)) return false;

            // Both formats pass the same arguments and differ only in outPath's extension. Any
            // other ExportType writes nothing, yet the method still returns true.
            switch (ExportType)
            {
                case "SRT":
                    ExportText(SubtitleList, outPath, Localization.Localization.Get("AIText"));
                    break;
                case "TXT":
                    ExportText(SubtitleList, outPath, Localization.Localization.Get("AIText"));
                    break;
                default:
                    break;
            }

            return true;
        }

        private void ConvertCommandImpl(object obj)
        {
            // Playback is paused before the limit check, so a refused conversion still leaves the
            // player paused.
            PlayerVM?.Pause();
            if (LimitText("AI"))
                return;
        }

        private void CopyCommandImpl(object obj)
        {
            CopyToClipboard();
        }

        private async void ReaddCommandImpl(object obj)
        {
            // Only the first chosen path is used. A cancelled dialog leaves the current source and
            // text untouched.
            string filePath = OpenVideoFileDialog(false).FirstOrDefault();
            if (string.IsNullOrEmpty(filePath)) return;
            // Remembers the chosen file's folder in InDir.
            InDir = Path.GetDirectoryName(filePath);
            List<TrackItem> videoItems = await GetVideoItems(new List<string>() { filePath });
            if (videoItems.Count > 0)
            {
                // ImportFile is started without being awaited, so the clearing below runs at once.
                // The clearing happens even when the file yielded no items.
                var _ = ImportFile(videoItems);
            }
            SubtitleList.Clear();
            TextSource = "";
        }

        public void CopyToClipboard()
        {
            // Copies the current TextSource and then shows a confirmation toast.
            Clipboard.SetText(this.TextSource);
            LoadToast(Localization.Localization.Get("CopySuccess"));
        }

        public void SetPreview()
        {
            // Always restarts at position 0, keeping only the current play state.
            SetPreview((bool)PlayerVM?.PlayerServer?.Playing, 0);
        }

        public void SetPreview(bool playing, double progress)
        {
            PlayerService.Preview(SourceItem, playing, progress, 1);
        }

        /// <summary>
        /// After the base cancel, drops any produced text so the screen shows no result.
        /// </summary>
        public override void SwitchCancel()
        {
            base.SwitchCancel();
            SubtitleList.Clear();
            TextSource = "";
        }

    }

}
