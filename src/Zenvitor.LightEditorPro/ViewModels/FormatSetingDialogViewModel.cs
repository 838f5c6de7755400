/*
 * Backs a dialog for choosing an output format and one of its resolution or audio presets. Init
 * loads every format once from ConvertFormatOperate and builds the format-name list and the static
 * extension map. Before each showing, the caller runs SetSelect for video (Type 0) or
 * SetSelectAudio for audio (Type 1). Either method filters the loaded list into
 * FormatResolutionSettings, resets the selection flags and preselects the requested format and
 * preset. OK copies the chosen format and preset into a new SelectFormatResolution for the caller
 * to read afterwards. Because the filtered list holds the same objects as the loaded list, preset
 * changes persist between showings.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Properties;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;


namespace Zenvitor.LightEditorPro.ViewModels
{
    class FormatSetingDialogViewModel : DialogViewModel
    {
        private List<string> formats;
        public List<string> Formats
        {
            get
            {
                return this.formats;
            }
            set
            {
                this.Set<List<string>>("Formats", ref this.formats, value);
            }
        }
        private string title;
        public string Title
        {
            get
            {
                return this.title;
            }
            set
            {
                this.Set<string>("Title", ref this.title, value);
            }
        }
        private FormatResolution selectFormatResolution;
        public FormatResolution SelectFormatResolution
        {
            get
            {
                return this.selectFormatResolution;
            }
            set
            {
                this.Set<FormatResolution>("SelectFormatResolution", ref this.selectFormatResolution, value);
            }
        }
        /// <summary>
        /// Static, so it is shared by all instances and rebuilt whenever any instance runs Init. It
        /// maps each Format name to its Extension.
        /// </summary>
        public static Dictionary<string, string> FormatExtensions { get; set; }

        private FormatResolutionSetting currentFormatSetting;
        public FormatResolutionSetting CurrentFormatSetting
        {
            get
            {
                return this.currentFormatSetting;
            }
            set
            {
                this.Set("CurrentFormatSetting", ref this.currentFormatSetting, value);
            }
        }

        private ObservableCollection<FormatResolutionSetting> formatResolutionSettings;
        public ObservableCollection<FormatResolutionSetting> FormatResolutionSettings
        {
            get
            {
                return this.formatResolutionSettings;
            }
            set
            {
                this.Set("FormatResolutionSettings", ref this.formatResolutionSettings, value);
            }
        }

        private ObservableCollection<FormatResolutionSetting> originalFormatResolutionSettings;
        public ObservableCollection<FormatResolutionSetting> OriginalFormatResolutionSettings
        {
            get
            {
                return this.originalFormatResolutionSettings;
            }
            set
            {
                this.Set("OriginalFormatResolutionSettings", ref this.originalFormatResolutionSettings, value);
            }
        }
        public FormatSetingDialogViewModel()
        {
            this.Init();
        }
        /// <summary>
        /// Resets only DialogResult to null, so the same instance can be shown again without
        /// reloading formats.
        /// </summary>
        public void ReInit()
        {
            this.DialogResult = default(bool?);
        }
        public void Init()
        {
            this.OriginalFormatResolutionSettings = new ObservableCollection<FormatResolutionSetting>();
            this.OriginalFormatResolutionSettings = ConvertFormatOperate.GetFormats();
            // The format names keep the order GetFormats returned.
            this.Formats = this.OriginalFormatResolutionSettings.Select(o => o.Format).ToList();
            FormatExtensions = new Dictionary<string, string>();
            // Dictionary.Add throws ArgumentException on a repeated key, so each Format string
            // must be unique or Init, and with it the constructor, fails.
            this.OriginalFormatResolutionSettings.ToList().ForEach(o => FormatExtensions.Add(o.Format, o.Extension));
        }
        /// <summary>
        /// targetFormat and targetWidth/targetHeight choose the preselection; fileWidth/fileHeight
        /// describe the source file and become an extra preset.
        /// </summary>
        public void SetSelect(string targetFormat, int targetWidth, int targetHeight, int fileWidth, int fileHeight)
        {
            Title = Lang.Get("videoFormat");
            // Cleared so that a result from an earlier OK is not read as the answer to this
            // showing.
            SelectFormatResolution = null;
            FormatResolutionSettings = new ObservableCollection<FormatResolutionSetting>();
            // These are the loaded objects themselves, not copies, so the edits below change them
            // in place.
            foreach (FormatResolutionSetting item in this.OriginalFormatResolutionSettings.Where(o => o.Type == 0))
            {
                FormatResolutionSettings.Add(item);
            }

            foreach (FormatResolutionSetting item in this.FormatResolutionSettings)
            {
                // Id 1 marks the source-file preset that an earlier call inserted. Removing it
                // before inserting the new one keeps a single such entry at index 0. Example: a
                // call for a 1920x1080 file and then one for a 1280x720 file leaves only the
                // 1280x720 entry.
                ResolutionSetting preRs = item.ResolutionSettings.FirstOrDefault(o => o.Id == 1);
                if (preRs != null)
                {
                    item.ResolutionSettings.Remove(preRs);
                }
                foreach (ResolutionSetting rs in item.ResolutionSettings)
                {
                    rs.IsSelected = false;
                }
                ResolutionSetting sourceRs = new ResolutionSetting(Lang.Get("sourceFileResolution"), fileWidth.ToString(), fileHeight.ToString());
                sourceRs.Id = 1;
                sourceRs.IsSelected = true;
                // The source-file preset becomes the current choice for every video format unless
                // a target match below replaces it.
                item.CurrentResolutionSetting = sourceRs;
                item.ResolutionSettings.Insert(0, sourceRs);
            }


            // Formats are matched case-insensitively, so "mp4" finds "MP4". If none matches,
            // CurrentFormatSetting keeps whatever value it had before.
            var currentItem = FormatResolutionSettings.FirstOrDefault(o => o.Format.ToLower() == targetFormat.ToLower());
            if (currentItem != null)
            {
                this.CurrentFormatSetting = currentItem;
                // Only this format gets the target preset; if no preset has exactly that width and
                // height, the source-file preset stays current.
                var defaultRs = CurrentFormatSetting.ResolutionSettings.FirstOrDefault(o => o.Width == targetWidth && o.Hight == targetHeight);
                if (defaultRs != null)
                {
                    defaultRs.IsSelected = true;
                    CurrentFormatSetting.CurrentResolutionSetting = defaultRs;
                }
            }
        }

        /// <summary>
        /// quality and bitRate select the audio preset to preselect within targetFormat.
        /// </summary>
        public void SetSelectAudio(string targetFormat, int quality, int bitRate)
        {
            Title = Lang.Get("audioFormat");
            SelectFormatResolution = null;
            FormatResolutionSettings = new ObservableCollection<FormatResolutionSetting>();
            foreach (FormatResolutionSetting item in this.OriginalFormatResolutionSettings.Where(o => o.Type == 1))
            {
                FormatResolutionSettings.Add(item);
            }

            foreach (FormatResolutionSetting item in this.FormatResolutionSettings)
            {
                foreach (ResolutionSetting rs in item.ResolutionSettings)
                {
                    rs.IsSelected = false;
                }
                // Each audio format defaults to its preset with AudioQulity 1, or to its first
                // preset when none has it.
                var defaultRs = item.ResolutionSettings.FirstOrDefault(o => o.AudioQulity == 1);
                if (defaultRs != null)
                {
                    defaultRs.IsSelected = true;
                    item.CurrentResolutionSetting = defaultRs;
                }
                else
                {
                    item.ResolutionSettings.FirstOrDefault().IsSelected = true;
                    item.CurrentResolutionSetting = item.ResolutionSettings.FirstOrDefault();
                }
            }


            var currentItem = FormatResolutionSettings.FirstOrDefault(o => o.Format.ToLower() == targetFormat.ToLower());
            if (currentItem != null)
            {
                this.CurrentFormatSetting = currentItem;
                // The default flags set above are cleared for the target format. If no preset
                // matches both quality and bit rate, none is flagged, while
                // CurrentResolutionSetting keeps the default.
                foreach (ResolutionSetting rs in CurrentFormatSetting.ResolutionSettings)
                {
                    rs.IsSelected = false;
                }
                var defaultRs = CurrentFormatSetting.ResolutionSettings.FirstOrDefault(o => o.AudioQulity == quality && o.AudioBitRate == bitRate);
                if (defaultRs != null)
                {
                    defaultRs.IsSelected = true;
                    CurrentFormatSetting.CurrentResolutionSetting = defaultRs;
                }
            }
        }

        protected override bool OnOK()
        {
            // Requires CurrentFormatSetting and its CurrentResolutionSetting to be set, or this
            // throws NullReferenceException. DisplayName joins the format and the preset label
            // with a dash: for example, "MP4" and "1080P" give "MP4-1080P".
            this.SelectFormatResolution = new FormatResolution();
            this.SelectFormatResolution.Extension = this.CurrentFormatSetting.Extension;
            this.SelectFormatResolution.Format = this.CurrentFormatSetting.Format;
            this.SelectFormatResolution.AudioQulity = this.CurrentFormatSetting.CurrentResolutionSetting.AudioQulity;
            this.SelectFormatResolution.AudioBitRate = this.CurrentFormatSetting.CurrentResolutionSetting.AudioBitRate;
            this.SelectFormatResolution.Width = this.CurrentFormatSetting.CurrentResolutionSetting.Width;
            this.SelectFormatResolution.Hight = this.CurrentFormatSetting.CurrentResolutionSetting.Hight;

            if (CurrentFormatSetting.Type == 0)
            {
                SelectFormatResolution.DisplayName = CurrentFormatSetting.Format + "-" + CurrentFormatSetting.CurrentResolutionSetting.DisplayName;
            }
            else
            {
                SelectFormatResolution.DisplayName = CurrentFormatSetting.Format + "-" + CurrentFormatSetting.CurrentResolutionSetting.DisplayName;
            }
            // The base returns true, so the OK command goes on to set DialogResult and close the
            // window.
            return base.OnOK();

        }
    }
}
