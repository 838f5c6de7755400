/*
 * Backs the AI translation export dialog. The constructor takes the source and target translation
 * info and whether translated audio exists, builds the three subtitle language choices and picks
 * the starting export type. FunctionSelectCommand sets ExportType, and that setter updates the
 * export button caption and CanExport together. ExportCommand packs the current choices into a new
 * TranslateExportPara in ExportPara, then runs the inherited CloseCommand.
 */
using Zenvitor.LightEditorPro.Models;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.ObjectModel;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;

namespace Zenvitor.LightEditorPro.ViewModels
{
    internal class AITranslateExportViewModel : DialogViewModel
    {
        #region frame

        public ObservableCollection<SubtitleLangDisplay> SubtitleLangDisplays { get; set; } = new ObservableCollection<SubtitleLangDisplay>();

        public TranslateExportPara ExportPara { get; set; }
        public TranslateInfo OriginTranslateInfo { get; private set; }
        public TranslateInfo TargetTranslateInfo { get; private set; }

        private int exportType = 0;

        /// <summary>
        /// The setter runs its switch on every assignment, even when the value is unchanged, so the
        /// caption and CanExport are recomputed each time. Type 0 is MP4 video, 1 is MP3 audio and
        /// 2 is SRT subtitles; any other value disables export and clears the caption.
        /// </summary>
        public int ExportType
        {
            get { return exportType; }
            set
            {
                Set(() => ExportType, ref exportType, value);
                switch (value)
                {
                    case 0:
                        ExportBtnName = LangEx.Get("ExportVideo") + "(MP4)";
                        CanExport = true;
                        break;
                    case 1:
                        ExportBtnName = LangEx.Get("ExportAudio") + "(MP3)";
                        // Audio export is allowed only when translated audio exists.
                        // HasTranslateAudio is read at this moment, so a later change to it does
                        // not update CanExport until ExportType is set again.
                        CanExport = HasTranslateAudio;
                        break;
                    case 2:
                        ExportBtnName = LangEx.Get("ExportSubtitle") + "(SRT)";
                        CanExport = true;
                        break;
                    default:
                        CanExport = false;
                        ExportBtnName = "";
                        break;
                }
            }
        }

        public string OriginLangName { get; set; }
        private string targetLangName;

        public string TargetLangName
        {
            get
            {
                return targetLangName;
            }
            set
            {
                Set(() => TargetLangName, ref targetLangName, value);
            }
        }

        private int currentVideoLangDisplay;

        public int CurrentVideoLangDisplay
        {
            get { return currentVideoLangDisplay; }
            set { Set(() => CurrentVideoLangDisplay, ref currentVideoLangDisplay, value); }
        }

        private int currentSubtitleLangDisplay;

        public int CurrentSubtitleLangDisplay
        {
            get { return currentSubtitleLangDisplay; }
            set
            {
                Set(() => CurrentSubtitleLangDisplay, ref currentSubtitleLangDisplay, value);
            }
        }

        private bool hasTranslateAudio = false;

        public bool HasTranslateAudio
        {
            get { return hasTranslateAudio; }
            set
            {
                Set(() => HasTranslateAudio, ref hasTranslateAudio, value);
            }
        }

        private bool isWithTranslateAudio = true;

        public bool IsWithTranslateAudio
        {
            get { return isWithTranslateAudio; }
            set { Set(() => IsWithTranslateAudio, ref isWithTranslateAudio, value); }
        }

        private bool isWithSubtitle = true;

        public bool IsWithSubtitle
        {
            get { return isWithSubtitle; }
            set { Set(() => IsWithSubtitle, ref isWithSubtitle, value); }
        }

        private string exportBtnName = LangEx.Get("ExportVideo") + "(MP4)";

        public string ExportBtnName
        {
            get { return exportBtnName; }
            set { Set(() => ExportBtnName, ref exportBtnName, value); }
        }

        private bool canExport = true;

        public bool CanExport
        {
            get { return canExport; }
            set { Set(() => CanExport, ref canExport, value); }
        }

        #endregion

        #region Command
        public RelayCommand<object> FunctionSelectCommand { get; private set; }

        public RelayCommand ExportCommand { get; private set; }
        #endregion

        #region construct
        public AITranslateExportViewModel()
        {

        }

        public AITranslateExportViewModel(TranslateInfo originTranslateInfo, TranslateInfo targetTranslateInfo, bool hasTranslateAudio, int exportType = 0)
        {
            // The commands are created only in this constructor.
            FunctionSelectCommand = new RelayCommand<object>((param) => FunctionSelectCommandImpl(param));
            ExportCommand = new RelayCommand(() => { ExportCommandImpl(); });

            OriginTranslateInfo = originTranslateInfo;
            TargetTranslateInfo = targetTranslateInfo;
            // HasTranslateAudio must be set before ExportType, because the ExportType setter reads
            // it to decide CanExport for type 1.
            HasTranslateAudio = hasTranslateAudio;

            ExportType = exportType;

            // Both TranslateInfo arguments must be non-null, since their Lang is read here; the
            // converted names feed the subtitle choices below.
            OriginLangName = LangHelper.GetConvertName(OriginTranslateInfo.Lang);
            TargetLangName = LangHelper.GetConvertName(TargetTranslateInfo.Lang);

            // The three entries use Type 1 for the original language, 2 for the target language
            // and 3 for both names joined with a plus sign.
            SubtitleLangDisplays.Clear();
            SubtitleLangDisplays.Add(new SubtitleLangDisplay { Type = 1, LangDisplay = LangEx.Get("OriginSubtitle") + "(" + OriginLangName + ")" });
            SubtitleLangDisplays.Add(new SubtitleLangDisplay { Type = 2, LangDisplay = LangEx.Get("TargetSubtitle") + "(" + TargetLangName + ")" });
            SubtitleLangDisplays.Add(new SubtitleLangDisplay { Type = 3, LangDisplay = LangEx.Get("DoubleSubtitle2") + "(" + OriginLangName + "+" + TargetLangName + ")" });

            // Both selections start at 2 and are copied unchanged into ExportPara by
            // ExportCommandImpl.
            CurrentVideoLangDisplay = 2;
            CurrentSubtitleLangDisplay = 2;
        }
        #endregion
        #region command Impl
        private void FunctionSelectCommandImpl(object param)
        {
            // A null parameter is treated as "0". Only "0", "1" and "2" are parsed, and anything
            // else falls back to 0, so int.Parse only ever sees those three values. For example,
            // "2" gives ExportType 2 and the SRT caption.
            string p = Convert.ToString(param ?? "0");

            switch (p)
            {
                case "0":
                case "1":
                case "2":
                    ExportType = int.Parse(p);
                    break;
                default:
                    ExportType = 0;
                    break;
            }
        }

        private void ExportCommandImpl()
        {
            ExportPara = new TranslateExportPara();
            ExportPara.ExportType = ExportType;
            // MergeAudioType is 0 when translated audio is merged and 1 otherwise.
            ExportPara.MergeAudioType = IsWithTranslateAudio ? 0 : 1;
            ExportPara.IsWithSubtitle = IsWithSubtitle;
            ExportPara.VideoSubtitleType = CurrentVideoLangDisplay;
            ExportPara.SubtitleType = CurrentSubtitleLangDisplay;
            // 0 maps to mp4, 1 to mp3 and every other value to srt.
            ExportPara.FileFormat = ExportType == 0 ? "mp4" : ExportType == 1 ? "mp3" : "srt";

            // ExportPara is fully filled before the dialog's CloseCommand runs.
            CloseCommand.Execute(null);
        }
        #endregion
    }
}
