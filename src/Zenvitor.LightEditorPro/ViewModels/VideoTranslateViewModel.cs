/*
 * Drives the AI video translation screen through one long-lived view model, and every step shares
 * its state. A run starts in ConvertCommandImpl or LoadVideoTranslateInfo. Both end in
 * LoadVideoTranslateData, which fills TranslateInfos, SubtitleList and PreviewSubtitleList, and
 * then in SetPreview and SetPreviewAss, which rebuild the player and the subtitle overlay. Later
 * edits arrive through the commands, the overridden RaisePropertyChanged and
 * SegmentStylePropertyChanged, which push changes to the server by TaskId. The canOperate and
 * canRefresh flags hold those side effects back while a load or a style preset is being applied.
 * Translate, merge and export each own a CancellationTokenSource that a new run replaces and
 * SetDefault cancels. SetDefault also empties the shared lists in place, so the collection views
 * built in the constructor stay attached to them.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Oss;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Extensions;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Views;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.SubtitleEdit;
using Zenvitor.Utils;
using RecCloud.CustomControl.BaseDialogs;
using RecCloud.CustomControl.Dialogs;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.Passport;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using log4net;
using MvvmDialogs;
using RecCloud.WebServer;
using RecCloud.WebServer.Exceptions;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Data;
using Timer = System.Timers.Timer;
using ResultStatue = Zenvitor.CommUtilities.Services.RecCloud.ResultStatue;
using Newtonsoft.Json.Linq;
using RecCloud.WebServer.Model.AITextToVoice;
using RecCloud.WebServer.Model;

namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>
    /// Screen model for AI video translation: it uploads the source, runs the cloud translate and
    /// dub, loads the result for subtitle and voice editing, and exports. Most edits are pushed to
    /// the server right away, keyed by TaskId.
    /// </summary>
    class VideoTranslateViewModel : TranslateBaseViewModel
    {
        #region 字段
        /// <summary>
        /// The progress dialog of LoadVideoTranslateInfo. It is kept in a field so the catch in
        /// that method can close the same instance that the try opened.
        /// </summary>
        ProgressDialog dialog = null;
        /// <summary>
        /// Created in the constructor with a 5 s interval. ConvertCommandImpl starts it once the
        /// translate request is built and stops it when the run ends. As a System.Timers.Timer, it
        /// raises Elapsed on a thread-pool thread.
        /// </summary>
        private readonly Timer tipTimer;//转换提示计时器
        /// <summary>
        /// Token for the running upload and translate. ConvertCommandImpl cancels and replaces it
        /// at the start of each run, and SetDefault cancels it, so the upload callback and
        /// StartTranslate of an abandoned run see the cancellation.
        /// </summary>
        private CancellationTokenSource translateTokenSource = null;//转换任务标识
        /// <summary>
        /// Token for the running merge poll and download. Every StartToCreateParialAudio call with
        /// its own prompt replaces it, and SetDefault cancels it.
        /// </summary>
        private CancellationTokenSource partialAudioTokenSource = null;//合成转换任务标识
        /// <summary>
        /// Token for the worker started by Export. The cancel confirmation in the export dialog and
        /// SetDefault both cancel it.
        /// </summary>
        private CancellationTokenSource exportTokenSource = null;//导出任务标识
        /// <summary>
        /// Created by Play on first use and reused for every voice sample. It is separate from the
        /// main PlayerVM player, whose start makes serverPropertyChanged stop the sample.
        /// </summary>
        public MediaPlayer mediaPlayer;//试听播放器
        /// <summary>
        /// The voice whose sample was played last. Stop resets its ItemAuditionIsPlay each time it
        /// runs, so that row's play button returns to the stopped state.
        /// </summary>
        private VoicesItem listeningItem = null;//试听的项
        /// <summary>
        /// Called by the single MediaEnded handler attached in Play. Each Play call overwrites it,
        /// so only the latest sample's end action runs.
        /// </summary>
        private Action playEndAction;
        #endregion
        #region 属性
        /// <summary>
        /// Set by the view. ScrollToItem forwards the player position to it and does nothing while
        /// it is null.
        /// </summary>
        public VideoTranslateView HostControl { get; set; }//控件对象
        private VideoTranslateData videoTranslateData;
        /// <summary>
        /// The setter assigns and then raises HasDetailTask, because HasDetailTask, TaskId and
        /// SpeakerIdentification are all computed from this object. SetDefault sets it to null,
        /// which makes TaskId empty and turns every server update into an early return.
        /// </summary>
        public VideoTranslateData VideoTranslateData
        {
            get
            {
                return videoTranslateData;
            }
            set
            {
                videoTranslateData = value;
                RaisePropertyChanged("HasDetailTask");
            }
        }

        private TrackItem sourceItem;
        /// <summary>
        /// Set raises "SourceItem", and the RaisePropertyChanged override then copies
        /// SourceSize.Height into ScreenHeight. The subtitle Bottom conversion therefore uses the
        /// new frame height.
        /// </summary>
        public TrackItem SourceItem
        {
            get
            {
                return sourceItem;
            }
            set
            {
                Set(() => SourceItem, ref sourceItem, value);
            }
        }
        /// <summary>
        /// Canvas size used for preview, subtitle layout and export. Audio-only sources get a fixed
        /// 1280x720 frame because they are shown over a still image.
        /// </summary>
        public Size SourceSize
        {
            get
            {
                if (SourceItem == null)
                {
                    return new Size(0, 0);
                }
                else if (SourceItem is AudioItem)
                {
                    return new Size(1280, 720);
                }
                return new Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height);
            }
        }

        #region 操作信息
        /// <summary>
        /// Seconds of source allowed by the trial. EquityLimit clears it to 0 on every
        /// full-translate check and sets it to limit_duration only when the user takes the trial in
        /// the points prompt. While it is above 0, Export cuts the muted video to the dubbed audio
        /// length.
        /// </summary>
        public double ConvertCutDuration { get; set; } = 0;
        /// <summary>
        /// The dubbed voice track. It is replaced after a translate, after a task load and after
        /// each finished merge, and SetPreview and ExportCommandImpl mix it with BgmAudioItem.
        /// SetDefault sets it back to null.
        /// </summary>
        public AudioItem CurrentPartialAudioItem { get; set; } = null;
        /// <summary>
        /// The background track downloaded from bgm_url. Preview and export set its Splitindex to 1
        /// before mixing it with the voice track. SetDefault does not clear it.
        /// </summary>
        public AudioItem BgmAudioItem { get; set; } = null;
        public AudioItem FullAudioItem { get; set; } = null;
        /// <summary>
        /// Current player position, or 0 while no source is loaded. ExportCommandImpl saves it
        /// before exporting and returns to it afterwards, and serverPropertyChanged passes it to
        /// ScrollToItem on every progress change.
        /// </summary>
        public double Progress
        {
            get
            {
                if (PlayerVM?.PlayerServer != null && HasSource)
                {
                    return PlayerVM.PlayerServer.Progress;
                }
                return 0;
            }
        }
        #endregion

        #region 翻译信息
        /// <summary>
        /// After LoadVideoTranslateData it holds exactly two entries, origin at index 0 and target
        /// at index 1. ExportCommandImpl relies on that layout. SetDefault empties it.
        /// </summary>
        public List<TranslateInfo> TranslateInfos { get; set; } = new List<TranslateInfo>();
        private TranslateInfo currentTranslate;
        /// <summary>
        /// After a load this is the origin TranslateInfo. SetDefault(false) replaces it with an
        /// empty TranslateInfo and SetDefault(true) with null, which is why HasSubtitle and
        /// IsSingleBackgroud both handle null.
        /// </summary>
        public TranslateInfo CurrentTranslate
        {
            get
            {
                return currentTranslate;
            }
            set
            {
                Set(() => CurrentTranslate, ref currentTranslate, value);
            }
        }

        /// <summary>
        /// A default view over the SubtitleList instance that exists when the constructor runs,
        /// sorted by BeginTime. A List&lt;T&gt; raises no collection change events, so any code
        /// that refills SubtitleList calls Refresh on this view afterwards.
        /// </summary>
        public ICollectionView SubtitleView { get; set; }
        private List<VoiceSubtitleInfo> subtitleList = new List<VoiceSubtitleInfo>();
        /// <summary>
        /// Origin lines shown in the editor. Loads and SetDefault clear and refill this same list
        /// object. Assigning a new list through the setter would leave SubtitleView bound to the
        /// old instance.
        /// </summary>
        public List<VoiceSubtitleInfo> SubtitleList
        {
            get { return subtitleList; }
            set
            {
                Set(() => SubtitleList, ref subtitleList, value);
            }
        }
        private List<VoiceSubtitleInfo> previewSubtitleList = new List<VoiceSubtitleInfo>();
        /// <summary>
        /// Target lines. Preview type 2 shows them, UpdateSubtitleToServer sends them for type 1,
        /// and in speaker mode each one carries its own voice, volume and speaker.
        /// </summary>
        public List<VoiceSubtitleInfo> PreviewSubtitleList
        {
            get { return previewSubtitleList; }
            set
            {
                Set(() => PreviewSubtitleList, ref previewSubtitleList, value);
            }
        }
        /// <summary>
        /// A plain auto-property that raises nothing itself. The RaisePropertyChanged case for this
        /// name runs only when the view raises it, and in speaker mode that case reads this value
        /// without a null check.
        /// </summary>
        public VoiceSubtitleInfo CurrentPreviewSubtitle { get; set; }
        private SegmentText segmentStyle;
        /// <summary>
        /// The setter unhooks the old style before Set and hooks the new one after it, so only
        /// changes on the current style reach SegmentStylePropertyChanged. LoadVideoTranslateData
        /// assigns a new style on every load.
        /// </summary>
        public SegmentText SegmentStyle
        {
            get
            {
                return segmentStyle;
            }
            set
            {
                if (segmentStyle != null)
                {
                    segmentStyle.PropertyChanged -= SegmentStylePropertyChanged;
                }
                Set(() => SegmentStyle, ref segmentStyle, value);
                if (segmentStyle != null)
                {
                    segmentStyle.PropertyChanged += SegmentStylePropertyChanged;
                }
            }
        }
        /// <summary>
        /// It dereferences SegmentStyle without a null check, so SegmentStyle must be set whenever
        /// CurrentTranslate is non-null and this is read.
        /// </summary>
        public bool IsSingleBackgroud
        {
            get
            {
                // True when there is no translation or the subtitle background is turned off.
                // While this is false, StyleChanged needs a measured width and height for each
                // subtitle.
                return CurrentTranslate == null || !SegmentStyle.BackgroundDataStyle.ShowBackground;
            }
        }
        /// <summary>
        /// Presets read from disk by LoadSubtitleStyle. StyleSetCommand applies one through
        /// StyleSet.
        /// </summary>
        public List<SubtitleStyle> SubtitleStyles { get; set; }
        #endregion

        #region 翻译配置
        /// <summary>
        /// Filled by RefreshTranslateLangs, which puts the same TranslateLangInfo objects into
        /// SourceLangs and TargetLangs and adds an extra first source entry.
        /// </summary>
        public ObservableCollection<TranslateLangInfo> SourceLangs { get; set; } = new ObservableCollection<TranslateLangInfo>();
        public ObservableCollection<TranslateLangInfo> TargetLangs { get; set; } = new ObservableCollection<TranslateLangInfo>();

        /// <summary>
        /// False only while StyleSet copies a preset into SegmentStyle. SegmentStylePropertyChanged
        /// does nothing during that window, and StyleSet then redraws and uploads once.
        /// </summary>
        bool canRefresh = true;
        /// <summary>
        /// False only while LoadVideoTranslateData runs. The RaisePropertyChanged cases for
        /// PreviewSutitleType, IsPlayTranslateAudio and CurrentVoicesItem check it, so values
        /// copied from the server are not sent back or redrawn midway through the load. SetDefault
        /// forces it back to true.
        /// </summary>
        bool canOperate = true;
        private string currentSourceLang = "";
        /// <summary>
        /// A language code. The empty code is the first SourceLangs entry. Each change refreshes
        /// CurrentSourceLangName through RaisePropertyChanged.
        /// </summary>
        public string CurrentSourceLang
        {
            get
            {
                return currentSourceLang;
            }
            set
            {
                Set(() => CurrentSourceLang, ref currentSourceLang, value);
            }
        }

        private string currentSourceLangName = "";
        public string CurrentSourceLangName
        {
            get
            {
                return currentSourceLangName;
            }
            set
            {
                Set(() => CurrentSourceLangName, ref currentSourceLangName, value);
            }
        }
        private string sourceFilterText = "";
        /// <summary>
        /// Each change refreshes SourceLangsView and raises CurrentSourceLang again.
        /// </summary>
        public string SourceFilterText
        {
            get { return sourceFilterText; }
            set
            {
                Set(() => SourceFilterText, ref sourceFilterText, value);
            }
        }

        /// <summary>
        /// Filtered by the lambda set in the constructor. An empty or whitespace-only filter shows
        /// every language, and otherwise a language stays only if its Title contains the text,
        /// ignoring case.
        /// </summary>
        public ICollectionView SourceLangsView { get; set; }
        /// <summary>
        /// The target language chosen before any subtitles exist. The CurrentTargetLang handler
        /// updates it only while HasSubtitle is false. SetDefault(true) restores CurrentTargetLang
        /// from it, and SwitchCancel saves it to AppSettings.
        /// </summary>
        public string FrontTargetLang { get; set; } = AppSettings.TranslateTargetLang;
        private string currentTargetLang = AppSettings.TranslateTargetLang;
        /// <summary>
        /// Every change runs the CurrentTargetLang case of RaisePropertyChanged. That case clears
        /// CurrentVoicesItem and reloads sound types and voices for the new language.
        /// </summary>
        public string CurrentTargetLang
        {
            get
            {
                return currentTargetLang;
            }
            set
            {
                Set(() => CurrentTargetLang, ref currentTargetLang, value);
            }
        }

        private string currentTargetLangName = "";
        public string CurrentTargetLangName
        {
            get
            {
                return currentTargetLangName;
            }
            set
            {
                Set(() => CurrentTargetLangName, ref currentTargetLangName, value);
            }
        }
        private string targetFilterText = "";
        /// <summary>
        /// Each change refreshes TargetLangsView and raises CurrentTargetLangName.
        /// </summary>
        public string TargetFilterText
        {
            get { return targetFilterText; }
            set
            {
                Set(() => TargetFilterText, ref targetFilterText, value);
            }
        }
        public ICollectionView TargetLangsView { get; set; }
        private double screenHeight = 1;
        /// <summary>
        /// Frame height in pixels. It starts at 1, which LoadVideoTranslateData treats as unknown,
        /// and follows SourceSize.Height whenever SourceItem changes, for example 720 for any audio
        /// source. It converts the style's Bottom between a percentage and pixels.
        /// </summary>
        public double ScreenHeight
        {
            get
            {
                return screenHeight;
            }
            set
            {
                Set(() => ScreenHeight, ref screenHeight, value);
            }
        }

        /// <summary>
        /// Voice categories for the current target language, filled by RefreshSoundTypeInfo.
        /// GetVoicesItem reads entry 0, so it needs at least one entry.
        /// </summary>
        public ObservableCollection<string> SoundTypeItems { get; set; } = new ObservableCollection<string>();
        private int selectedSoundTypeIndex;
        public int SelectedSoundTypeIndex
        {
            get
            {
                return selectedSoundTypeIndex;
            }
            set
            {
                Set(() => SelectedSoundTypeIndex, ref selectedSoundTypeIndex, value);
            }
        }
        /// <summary>
        /// Voice lists cached under the sound type followed by the target language code. Login
        /// changes, every task load and a successful favourite update remove entries, so those
        /// lists are fetched again.
        /// </summary>
        private Dictionary<string, List<VoicesItem>> VoicesTypeDic = new Dictionary<string, List<VoicesItem>>();
        /// <summary>
        /// The voice list on screen. RefreshVoicesItems and SetDefault clear and refill it in
        /// place, and GetVoicesItem matches names only against this list.
        /// </summary>
        public ObservableCollection<VoicesItem> VoicesItems { get; set; } = new ObservableCollection<VoicesItem>();
        private VoicesItem currentVoicesItem = null;
        public VoicesItem CurrentVoicesItem
        {
            get { return currentVoicesItem; }
            set
            {
                Set(() => CurrentVoicesItem, ref currentVoicesItem, value);
            }
        }
        /// <summary>
        /// The voice chosen before any subtitles exist. The CurrentVoicesItem handler updates it
        /// only while HasSubtitle is false, SetDefault(true) restores VoiceName from it, and
        /// SwitchCancel saves it to AppSettings.
        /// </summary>
        public string FrontVoiceName { get; set; } = AppSettings.TranslateVoiceName;
        /// <summary>
        /// The voice to reselect when a voice list reloads. RefreshVoicesItems and SetDefault pick
        /// the VoicesItems entry with this name, or the first entry when none matches.
        /// </summary>
        public string VoiceName { get; set; } = AppSettings.TranslateVoiceName;
        private int volume = 100;
        /// <summary>
        /// Starts at 100, and SetDefault(true) resets it to 100. A load sets it from the task, or
        /// from the first target line in speaker mode, and ConvertCommandImpl sends it with the
        /// translate request.
        /// </summary>
        public int Volume
        {
            get { return volume; }
            set
            {
                Set(() => Volume, ref volume, value);
            }
        }

        /// <summary>
        /// Maps a translate TaskId to its running merge task id. StartToCreateParialAudio writes
        /// the entry before polling and removes it when the merge ends or fails.
        /// RefreshAudioTaskState reads it to resume polling after the task is loaded again.
        /// </summary>
        public Dictionary<string, string> PartialAudioTaskids { get; set; } = new Dictionary<string, string>();
        #endregion

        #region 转换操作
        /// <summary>
        /// Shared by the translate overlay and the load dialog, which binds to its Progress.
        /// IsOperating shows the translate overlay.
        /// </summary>
        private OperateProgress convertProgress = new OperateProgress();
        public OperateProgress ConvertProgress
        {
            get
            {
                return convertProgress;
            }
            set
            {
                Set(() => ConvertProgress, ref convertProgress, value);
            }
        }
        private int operatingProgress = 0;
        public int OperatingProgress
        {
            get
            {
                return operatingProgress;
            }
            set
            {
                Set(() => OperatingProgress, ref operatingProgress, value);
            }
        }
        public AsyncRelayCommand ConvertCommand { get; private set; }
        public AsyncRelayCommand<object> ConvertPartialAudioCommand { get; private set; }
        #endregion

        #region 播放控制与编辑
        /// <summary>
        /// True once the current TranslateInfo has at least one line. Because it is computed, it is
        /// raised by hand after each load and reset. Several handlers use it to tell the setup
        /// stage (no task) from the editing stage.
        /// </summary>
        public bool HasSubtitle
        {
            get
            {
                return CurrentTranslate?.SubtitleList?.Count > 0;
            }
        }
        public ICommand StyleSetCommand { get; private set; }
        public ICommand PlayCommand { get; private set; }
        public ICommand EditCommand { get; private set; }
        private bool isPlayTranslateAudio = true;
        /// <summary>
        /// The setter keeps DisplayAudioName in step. Once canOperate is true, RaisePropertyChanged
        /// also sends the audio type to the server and rebuilds the preview with the chosen audio.
        /// </summary>
        public bool IsPlayTranslateAudio
        {
            get
            {
                return isPlayTranslateAudio;
            }
            set
            {
                Set(() => IsPlayTranslateAudio, ref isPlayTranslateAudio, value);
                DisplayAudioName = IsPlayTranslateAudio ? targetLangName : originLangName;
            }
        }
        #endregion

        #region 翻译试听
        public RelayCommand<VoicesItem> ListeningItemPlayCommand { get; private set; }
        /// <summary>
        /// True for every PreviewSutitleType except 0. SetPreviewAss, both SetCacheAss overloads
        /// and Export read it to decide whether subtitles are drawn at all.
        /// </summary>
        public bool ShowSubtitle
        {
            get
            {
                return PreviewSutitleType != 0;
            }
        }
        private string displayAudioName = "";
        public string DisplayAudioName
        {
            get { return displayAudioName; }
            set
            {
                Set(() => DisplayAudioName, ref displayAudioName, value);
            }
        }
        public RelayCommand FindReplaceCommand { get; private set; }
        #endregion

        #region 合成试听
        private bool showPartialAudioConvert = false;
        /// <summary>
        /// Shows the merge control. RefreshPartialAudioConvertVidib turns it on after subtitle,
        /// speaker or voice changes, and a finished or failed merge or SetDefault turns it off.
        /// </summary>
        public bool ShowPartialAudioConvert
        {
            get
            {
                return showPartialAudioConvert;
            }
            set
            {
                Set(() => ShowPartialAudioConvert, ref showPartialAudioConvert, value);
            }
        }

        private bool showPartialAudioConvertBorder = false;
        /// <summary>
        /// Highlighted state of the merge control. StartToCreateParialAudio clears it when a merge
        /// starts, and RefreshPartialAudioConvertVidib2 shows the control only while it is set.
        /// </summary>
        public bool ShowPartialAudioConvertBorder
        {
            get
            {
                return showPartialAudioConvertBorder;
            }
            set
            {
                Set(() => ShowPartialAudioConvertBorder, ref showPartialAudioConvertBorder, value);
            }
        }
        TranslateEquity translateEquity;
        /// <summary>
        /// Quota and price data. Every RefreshEquity call passes TaskId and SpeakerIdentification,
        /// and EquityLimit reads EquityData after awaiting a refresh.
        /// </summary>
        public TranslateEquity TranslateEquity
        {
            get
            {
                return translateEquity;
            }
            set
            {
                Set(() => TranslateEquity, ref translateEquity, value);
            }
        }
        private int translateTipVisibIndex = 0;
        /// <summary>
        /// -1 hides the tips and 0 to 3 select one. Only ConvertCommandImpl and TipTimer_Elapsed
        /// change it.
        /// </summary>
        public int TranslateTipVisibIndex
        {
            get
            {
                return translateTipVisibIndex;
            }
            set
            {
                Set(() => TranslateTipVisibIndex, ref translateTipVisibIndex, value);
            }
        }
        private bool showPartialAudioSuccess = false;
        /// <summary>
        /// Works as a one-shot trigger for the view. StartToCreateParialAudio sets it after a
        /// merge, and the RaisePropertyChanged case resets it.
        /// </summary>
        public bool ShowPartialAudioSuccess
        {
            get
            {
                return showPartialAudioSuccess;
            }
            set
            {
                Set(() => ShowPartialAudioSuccess, ref showPartialAudioSuccess, value);
            }
        }
        public RelayCommand MergeFailAnimationCommand { get; private set; }
        private bool showPartialAudioFail = false;
        public bool ShowPartialAudioFail
        {
            get
            {
                return showPartialAudioFail;
            }
            set
            {
                Set(() => ShowPartialAudioFail, ref showPartialAudioFail, value);
            }
        }
        /// <summary>
        /// Set by LoadVideoTranslateData and consumed by the next CurrentTargetLang change, so
        /// per-line voices are looked up once per speaker task load.
        /// </summary>
        bool canRefreshVoiceInSubtitle = false;
        #endregion

        #region 预览字幕
        private int previewSutitleType = 0;
        /// <summary>
        /// Values 0 to 3 as mapped by FinalPreviewSubtitleList. The setter also raises
        /// ShowSubtitle. The RaisePropertyChanged case then clears or redraws the overlay and saves
        /// the choice to the server, unless canOperate is false.
        /// </summary>
        public int PreviewSutitleType
        {
            get
            {
                return previewSutitleType;
            }
            set
            {
                Set(() => PreviewSutitleType, ref previewSutitleType, value);
                RaisePropertyChanged("ShowSubtitle");
            }
        }

        /// <summary>
        /// Display names for the origin and target codes. They are set on every load and used in
        /// the audio and subtitle menus and in DisplayAudioName.
        /// </summary>
        private string originLangName = "";
        private string targetLangName = "";
        /// <summary>
        /// Type 0 is the dubbed audio and type 1 the original, matching IsPlayTranslateAudio. The
        /// list is rebuilt on each load.
        /// </summary>
        public ObservableCollection<DisplayInfo> PlayAudioDisplays { get; set; } = new ObservableCollection<DisplayInfo>();
        /// <summary>
        /// Each Type is a PreviewSutitleType value. The list is rebuilt on each load.
        /// </summary>
        public ObservableCollection<SubtitleLangDisplay> SubtitleLangDisplays { get; set; } = new ObservableCollection<SubtitleLangDisplay>();
        /// <summary>
        /// Maps PreviewSutitleType to the subtitles shown: 0 is none, 1 is origin only, 2 is target
        /// only (PreviewSubtitleList) and 3 is origin plus target. Cases 1 and 3 set IsDouble on
        /// the shared SubtitleList items, so reading this property changes them.
        /// </summary>
        public List<VoiceSubtitleInfo> FinalPreviewSubtitleList
        {
            get
            {
                switch (PreviewSutitleType)
                {
                    case 0:
                        return new List<VoiceSubtitleInfo>();
                    case 1:
                        SubtitleList.ForEach(o => o.IsDouble = false);
                        return SubtitleList;
                    case 2:
                        return PreviewSubtitleList;
                    case 3:
                        SubtitleList.ForEach(o => o.IsDouble = true);
                        return SubtitleList;
                    default:
                        return PreviewSubtitleList;
                }
            }
        }
        #endregion

        #region 编辑
        public RelayCommand<object> TranslateSingleSubtitleCommand { get; private set; }
        #endregion

        #region 音色
        public RelayCommand<object> ClickVioceItemCommand { get; private set; }
        public RelayCommand<object> ClickSoundTypeCommand { get; private set; }
        public RelayCommand<object> DistinguishCommand { get; private set; }
        /// <summary>
        /// The preview line whose speaker popup is open. ClickSpeakerCommandImpl writes to it
        /// without a null check.
        /// </summary>
        public VoiceSubtitleInfo PopupSubtitleInfo { get; set; } = null;
        #endregion

        #region 共享音色
        public RelayCommand<object> UpdateVoicefavoritesCommand { get; private set; }
        #endregion

        #region 说话人音色
        /// <summary>
        /// Filled on load only for tasks with speaker identification, and emptied only by
        /// SetDefault. In speaker mode it is sent with every type 1 subtitle update.
        /// </summary>
        public ObservableCollection<SpeakerInfo> SpeakerInfos { get; set; } = new ObservableCollection<SpeakerInfo>();
        /// <summary>
        /// Created with this instance. UpdateVoicefavoritesToServer reads its PopupSoundTypeIndex
        /// and PopupVoicesItem.
        /// </summary>
        public SpeakerVoiceViewModel SpeakerVoiceVM { get; set; }
        bool hasSpeaker = false;
        /// <summary>
        /// HasSpeaker reflects the loaded task's speaker_identification and switches voice picking
        /// to per speaker. HasSpeakerSelected is the user's choice before a task exists.
        /// </summary>
        public bool HasSpeaker { get => hasSpeaker; set => Set(ref hasSpeaker, value); }
        bool hasSpeakerSelected = false;
        public bool HasSpeakerSelected { get => hasSpeakerSelected; set => Set(ref hasSpeakerSelected, value); }
        private SpeakerInfo currentSpeakerInfo;

        public SpeakerInfo CurrentSpeakerInfo
        {
            get { return currentSpeakerInfo; }
            set { Set(() => CurrentSpeakerInfo, ref currentSpeakerInfo, value); }
        }
        public RelayCommand<object> ClickSpeakerCommand { get; private set; }
        #endregion

        #region 状态控制
        /// <summary>
        /// A non-empty mp_task_id takes priority over task_id. An empty string means there is no
        /// server task, and every Update*ToServer method returns early on that.
        /// </summary>
        public string TaskId
        {
            get
            {
                if (VideoTranslateData == null)
                {
                    return "";
                }
                if (!string.IsNullOrEmpty(VideoTranslateData.mp_task_id))
                {
                    return VideoTranslateData.mp_task_id;
                }
                return VideoTranslateData?.task_id ?? "";
            }
        }
        /// <summary>
        /// Before a task exists this follows the user's checkbox. After that it follows what the
        /// server recorded for the task.
        /// </summary>
        public int SpeakerIdentification
        {
            get
            {
                if (string.IsNullOrEmpty(TaskId))
                {
                    return HasSpeakerSelected ? 1 : 0;
                }
                return VideoTranslateData.speaker_identification;
            }
        }
        /// <summary>
        /// True while a server task is loaded. The VideoTranslateData setter raises it.
        /// </summary>
        public bool HasDetailTask
        {
            get
            {
                return !string.IsNullOrEmpty(TaskId);
            }
        }
        /// <summary>
        /// Read from Passport on every access, so a login change affects the next request with no
        /// copy kept here.
        /// </summary>
        public string ApiToen
        {
            get
            {
                return Passport.Instance.ApiToken;
            }
        }
        public override string OutPutFilePath => "";
        /// <summary>
        /// The languages that get the shorter limits in GetTextLimitLength.
        /// </summary>
        HashSet<string> inputLangs = new HashSet<string>() { "zh", "tw", "ja" };
        #endregion

        #region 音频处理
        private Dictionary<string, AudioItem> VoicesAudioDic { get; set; } = new Dictionary<string, AudioItem>();
        #endregion

        #endregion
        #region 构造函数
        /// <summary>
        /// The collection views are created over the initial collections, so later code refills
        /// those collections in place instead of replacing them. RefreshAllInfo is async void and
        /// is not awaited, so the constructor returns before languages and voices arrive.
        /// LoadSubtitleStyle reads the preset files synchronously. The tip timer is configured
        /// here, but only ConvertCommandImpl starts it.
        /// </summary>
        public VideoTranslateViewModel()
        {
            SpeakerVoiceVM = new SpeakerVoiceViewModel(this);
            ShowResetBtn = false;
            TranslateEquity = new TranslateEquity();
            CurrentTranslate = new TranslateInfo();
            TranslateInfos = new List<TranslateInfo>();
            SubtitleStyles = new List<SubtitleStyle>();
            SubtitleView = CollectionViewSource.GetDefaultView(SubtitleList);
            SubtitleView.SortDescriptions.Add(new SortDescription("BeginTime", ListSortDirection.Ascending));

            SourceLangsView = CollectionViewSource.GetDefaultView(SourceLangs);
            // Emptiness is checked on the trimmed text, so a filter of only spaces keeps every
            // language.
            SourceLangsView.Filter = o =>
            {
                string filter = SourceFilterText.Trim();
                if (filter == "")
                {
                    return true;
                }
                return (o as TranslateLangInfo).Title.Contains(SourceFilterText, StringComparison.OrdinalIgnoreCase);
            };
            TargetLangsView = CollectionViewSource.GetDefaultView(TargetLangs);
            TargetLangsView.Filter = o =>
            {
                string filter = TargetFilterText.Trim();
                if (filter == "")
                {
                    return true;
                }
                return (o as TranslateLangInfo).Title.Contains(TargetFilterText, StringComparison.OrdinalIgnoreCase);
            };
            // Both async commands get null as their second argument. A new run cancels the token
            // of the earlier one instead.
            ConvertCommand = new AsyncRelayCommand(() => ConvertCommandImpl(), null);
            ConvertPartialAudioCommand = new AsyncRelayCommand<object>(param => ConvertPartialAudioCommandImpl(param), null);
            StyleSetCommand = new RelayCommand<object>(param => StyleSetCommandImpl(param));
            PlayCommand = new RelayCommand<object>(param => PlayCommandImpl(param));
            EditCommand = new RelayCommand<object>(param => EditCommandImpl(param));
            // The async lambda becomes an async void action, so RelayCommand returns before the
            // single-line translation finishes.
            TranslateSingleSubtitleCommand = new RelayCommand<object>(async param => await TranslateSingleSubtitleCommandImpl(param));
            ListeningItemPlayCommand = new RelayCommand<VoicesItem>(ListeningItemPlayCommandImpl);
            FindReplaceCommand = new RelayCommand(() => FindReplaceCommandImpl());
            ClickVioceItemCommand = new RelayCommand<object>(param => ClickVioceItemCommandImpl(param));
            ClickSoundTypeCommand = new RelayCommand<object>(param => ClickSoundTypeCommandImpl(param));
            MergeFailAnimationCommand = new RelayCommand(() => MergeFailAnimationCommandImpl());
            DistinguishCommand = new RelayCommand<object>(param => DistinguishCommandImpl(param));
            UpdateVoicefavoritesCommand = new RelayCommand<object>(param => UpdateVoicefavoritesCommandImpl(param));
            ClickSpeakerCommand = new RelayCommand<object>(param => ClickSpeakerCommandImpl(param));
            //注册播放器状态改变
            PlayerVM.ServerPropertyChanged = serverPropertyChanged;

            // The assignment just before this routes player changes to serverPropertyChanged and
            // replaces any handler PlayerVM held before. RefreshAllInfo then starts loading sound
            // types, voices and languages in the background.
            RefreshAllInfo();
            LoadSubtitleStyle();
            // Login changes clear the voice cache and reset the screen through
            // Instance_OnPassportLoginedStatusChanged.
            Passport.Instance.OnPassportLoginedStatusChanged += Instance_OnPassportLoginedStatusChanged;
            tipTimer = new Timer();
            tipTimer.Interval = 5000;
            tipTimer.Elapsed += TipTimer_Elapsed;
        }

        /// <summary>
        /// Input limits per subtitle language. zh, tw and ja allow 50 characters, or 12 for
        /// textType 1. Every other language allows 150, or 25.
        /// </summary>
        public int GetTextLimitLength(string langName, int textType)
        {
            if (inputLangs.Contains(langName))//中文，繁体，日文
            {
                return textType == 0 ? 50 : 12;
            }
            return textType == 0 ? 150 : 25;
        }

        private void TipTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Cycles the visible tip index through 0, 1, 2, 3 and back to 0 every 5 s.
            // ConvertCommandImpl sets it to -1 to hide all tips.
            var index = TranslateTipVisibIndex + 1;
            TranslateTipVisibIndex = index > 3 ? 0 : index;
        }
        #endregion
        #region 函数
        /// <summary>
        /// Acts only while this screen is the main window's current function. The voice cache is
        /// cleared so the next list load runs under the new token. Equity is then refreshed, and
        /// SetDefault(false) drops the loaded task while keeping the language and voice choices.
        /// </summary>
        private void Instance_OnPassportLoginedStatusChanged(Passport sender, EventArgs e)
        {
            if (ViewModelLocator.Instance.Main.CurrentFunction is VideoTranslateViewModel)
            {
                VoicesTypeDic.Clear();
                TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
                SetDefault(false);
            }
        }

        /// <summary>
        /// Runs the base import, then passes only the first item to the synchronous overload.
        /// Further items are ignored, and that overload's bool result is not used here.
        /// </summary>
        public override async Task ImportFile(List<TrackItem> videoItems) 
        {
            await base.ImportFile(videoItems);
            var firstItem = videoItems.FirstOrDefault();
            if (firstItem == null)
            {
                return;
            }
            ImportFile(firstItem);
        }

        /// <summary>
        /// Returns false when the clip is over 3 h or has no audio stream, after closing the
        /// loading dialog and showing a message. On success it resets the screen unless setDefault
        /// is false, records the path and source, and rebuilds the preview at position 0.
        /// </summary>
        public bool ImportFile(TrackItem firstItem, bool setDefault = true)
        {
            // Clip_duration is in microseconds, so 7,200,000,000 becomes 7200 s. Anything over 3 h
            // (10800 s) is rejected.
            double totalDuration = firstItem.InnerClipTime.Clip_duration * 1.0 / 1000.0 / 1000.0;
            if (totalDuration > 3 * 60 * 60)
            {
                // fileLoad is closed before the failure message is shown.
                fileLoad?.Close();
                ConvertFailDialog.ShowDialog(string.Format(LangEx.Get("ImportFail2Tip"), 3), "", LangEx.Get("OK"), false);
                return false;
            }
            if (firstItem.Task.AudioCount == 0)
            {
                fileLoad?.Close();
                ConvertFailDialog.ShowDialog(LangEx.Get("ImportNotAudioFailTip"), "", LangEx.Get("OK"), false);
                return false;
            }
            // Speaker identification is only offered up to 1 h, so longer files have it switched
            // off here.
            if (totalDuration > 3600)
            {
                // Only the checkbox is cleared here. DistinguishCommandImpl also refuses to turn
                // it back on for a source this long.
                HasSpeakerSelected = false;
            }
            // LoadVideoTranslateInfo passes false, so the subtitles and tracks it has just loaded
            // survive the import.
            if (setDefault)
            {
                SetDefault(false);
            }
            // ConvertCommandImpl uploads from FilePath and uses its file name as Title.
            FilePath = firstItem.DescriptionBase.FullPath;
            SourceItem = firstItem;
            if (SourceItem is AudioItem)
            {
                // Audio sources are previewed over a fixed image from the install folder. Its clip
                // time spans the whole audio in ms, so the image lasts as long as the sound.
                var imgPath = Path.Combine(App.RootDir, "PlayData\\AudioPlayImage.png");
                var dv = new DescriptionVideo(imgPath);
                ImageItem = new VideoImageItem(dv);
                ImageItem.SetClipTime(0, SourceItem.DescriptionBase.DurationValue.TotalMilliseconds);
            }
            // HasSubtitle is computed, so it is raised by hand after the possible reset above.
            RaisePropertyChanged("HasSubtitle");
            HasSource = true;
            // Starts paused at the beginning. SetPreview chooses the dubbed or the source audio
            // from the items present.
            SetPreview(false, 0);
            return true;
        }

        /// <summary>
        /// Does nothing until a voice is chosen. The order is the equity check, the upload with
        /// progress, the translate with server polling, loading the result, then downloading both
        /// audio tracks and rebuilding preview and subtitles. The cancel branch clears the overlay
        /// and timer itself, and the lines after the catch do it for success and for reported
        /// errors.
        /// </summary>
        private async Task ConvertCommandImpl()
        {
            try
            {
                if (CurrentVoicesItem != null)
                {
                    // Stops any voice sample before the upload starts.
                    Stop();
                    // Type 0 is the full-translate check, priced on the whole source duration. If
                    // the user takes the trial option, ConvertCutDuration is set to the trial
                    // length.
                    var canConvert = await EquityLimit(0, SourceItem.DescriptionBase.DurationValue.TotalSeconds, SpeakerIdentification);
                    if (!canConvert)
                    {
                        return;
                    }
                    TranslateTipVisibIndex = -1;
                    // Cancels any earlier translate run so its callbacks stop writing into
                    // ConvertProgress.
                    if (translateTokenSource != null)
                    {
                        translateTokenSource.Cancel();
                        translateTokenSource.Dispose();
                        translateTokenSource = null;
                    }
                    translateTokenSource = new CancellationTokenSource();
                    CancellationToken token = translateTokenSource.Token;

                    // Shows the overlay at 0 with the upload label until InitUploadFile reports
                    // percentages.
                    ConvertProgress.IsOperating = true;
                    ConvertProgress.Progress = 0;
                    ConvertProgress.Content = LangEx.Get("FileUploading");
                    Title = Path.GetFileName(FilePath);
                    await InitUploadFile(FilePath, (r, p) =>
                    {
                        // Runs on each upload progress report. On cancellation it aborts the
                        // upload and throws, which ends up in the cancellation branch of the catch
                        // below.
                        if (token.IsCancellationRequested)
                        {
                            r.CancelUpload();
                            token.ThrowIfCancellationRequested();
                        }
                        else
                        {
                            ConvertProgress.Progress = p.ProgressPercentage;
                        }
                    });
                    // InitUploadFile reports its outcome through StatueCode, ReturnState and
                    // uniqid rather than a return value. A forbidden account or token is passed on
                    // to UploadFailed.
                    if (StatueCode == ResultStatue.AccountOrToken_Forbid)
                    {
                        ConvertProgress.IsOperating = false;
                        UploadFailed(ReturnState, VipInfo.RecCloudAccountInfo);
                        return;
                    }

                    // An empty uniqid means the upload produced no file token, so the translate
                    // request cannot be built.
                    if (string.IsNullOrEmpty(uniqid))
                    {
                        log.Info("Upload file failed, uniqid is null");
                        ConvertProgress.IsOperating = false;
                        return;
                    }

                    // The bar restarts at 0 for the translate stage.
                    ConvertProgress.Progress = 0;
                    ConvertProgress.Content = LangEx.Get("VideoTranslating");

                    // The source language may be the empty code of the first SourceLangs entry.
                    // The voice comes from CurrentVoicesItem, which was checked above, and speaker
                    // identification from the checkbox, because no task exists yet.
                    var requestData = new
                    {
                        SourceLang = CurrentSourceLang,
                        SpeakerIdentification = HasSpeakerSelected ? 1 : 0,
                        NeedSpeechRecognition = 1,
                        TranslateLang = CurrentTargetLang,
                        FileToken = uniqid,
                        Voice = CurrentVoicesItem.voice,
                        volume = Volume,
                        audioType = 2,
                        sourceParam= VideoTranslateServer.SourceParam
                   };
                    TranslateTipVisibIndex = 0;
                    tipTimer.Start();
                    // Progress comes from the polling inside StartTranslate. A null result ends
                    // the method without loading anything.
                    VideoTranslateData translateInfo = await VideoTranslateServer.StartTranslate(requestData, ApiToen, p => ConvertProgress.Progress = p, token);
                    if (translateInfo != null)
                    {
                        // The full task is fetched again by mp_task_id, which TaskId also prefers
                        // once the data is loaded.
                        var videoTranslateData = await VideoTranslateServer.GetVideoTranslateResult(translateInfo.mp_task_id, ApiToen);
                        // Builds the subtitles, speakers, style and display options. From here on
                        // TaskId is set, and edits are sent to the server.
                        LoadVideoTranslateData(videoTranslateData);
                        TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
                        // Refreshes the account point balance after the translate.
                        ViewModelLocator.Instance.Main.AccountInfoVM.RefreshPoint();
                        // Without audio_url no tracks are downloaded, and SetPreview falls back to
                        // the source audio.
                        if (!string.IsNullOrEmpty(VideoTranslateData.audio_url))
                        {
                            ConvertProgress.Progress = 0;
                            ConvertProgress.Content = LangEx.Get("Processing");
                            // The dubbed voice track and the background track are downloaded
                            // separately. Preview and export mix them, with the background marked
                            // by Splitindex = 1.
                            CurrentPartialAudioItem = await DownloadAudioWithDeal(VideoTranslateData.audio_url, p =>
                            {
                                Application.Current.Dispatcher.Invoke(() => ConvertProgress.Progress = p);
                            }, token);
                            // The background download shares the token but reports no progress.
                            BgmAudioItem = await DownloadAudioWithDeal(VideoTranslateData.bgm_url, null, token);
                        }
                        // SubtitleList was refilled in place, so the sorted view is refreshed.
                        SubtitleView?.Refresh();
                        double progress = 0;
                        var firstItem = SubtitleList.FirstOrDefault();
                        if (firstItem != null)
                        {
                          // Starts PlayInterval ms after the first subtitle begins, so the player
                          // does not sit exactly on a boundary and jump to the next subtitle.
                          progress = (firstItem.BeginTime + AppSettings.PlayInterval) / 1000.0;//去掉刚好到0时就切到下一个字幕的问题
                        }
                        SetPreview(false, progress);
                        // Redraws the subtitle overlay for the PreviewSutitleType taken from the
                        // task.
                        SetPreviewAss();
                        RaisePropertyChanged("HasSubtitle");
                    }
                }
            }
            catch (Exception ex)
            {
                // A cancelled run ends quietly. Only the progress overlay and the tip timer are
                // reset.
                if (ex is TaskCanceledException || ex is OperationCanceledException)
                {
                    ConvertProgress.IsOperating = false;
                    tipTimer.Stop();
                    return;
                }
                log.Error("An error occurred in VideoTranslate:", ex);
                string message = LangEx.Get("ConvertFail2");
                WebServerException webServerException = ex as WebServerException;
                if (webServerException != null)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    switch (webServerException.ErrorCode)
                    {
                        // Transport and server errors share one message. Codes -10 and -11 get a
                        // separate one. Any other code keeps the generic ConvertFail2 text.
                        case "-1":
                        case "400":
                        case "500":
                        case "502":
                        case "503":
                        case "504":
                            message = LangEx.Get("ConvertFail5");
                            break;
                        case "-10":
                        case "-11":
                            message = LangEx.Get("ConvertFail4");
                            break;
                    }
                }
                // Every failure that is not a cancellation ends in this one modal message.
                ConvertFailDialog.ShowDialog(message, "", LangEx.Get("OK"), false);
            }
            // Reached after success and after a reported error, so the overlay and timer are
            // always cleared.
            ConvertProgress.IsOperating = false;
            tipTimer.Stop();
        }
        /// <summary>
        /// Starts a new merge with no task id and returns without awaiting it, so the command
        /// completes at once. The outcome shows through the ShowPartialAudio flags.
        /// </summary>
        private async Task ConvertPartialAudioCommandImpl(object obj)
        {
           StartToCreateParialAudio();
             
        }
        /// <summary>
        /// An empty audioTaskId creates a new merge task, which in speaker mode first needs the
        /// type 3 points confirmation. A non-empty id resumes polling an existing task with no
        /// charge prompt.
        /// </summary>
        public async Task<bool> StartToCreateParialAudio(string audioTaskId = "")
        {
            if (HasSpeaker && audioTaskId == "")
            {
                var canConvert = await EquityLimit(3, SourceItem.DescriptionBase.DurationValue.TotalSeconds, SpeakerIdentification);
                if (!canConvert)
                {
                    return false;
                }
            }
            // Resets the merge UI: the control is shown, and the border and both result triggers
            // are off. RetryConverting stays true while the merge runs.
            ShowPartialAudioConvert = true;
            ShowPartialAudioConvertBorder = false;
            ShowPartialAudioSuccess = false;
            ShowPartialAudioFail = false;
            TranslateEquity.RetryConverting = true;
            try
            {
                // Only one merge runs at a time. Starting a new one cancels the previous poll or
                // download.
                if (partialAudioTokenSource != null)
                {
                    partialAudioTokenSource.Cancel();
                    partialAudioTokenSource.Dispose();
                    partialAudioTokenSource = null;
                }
                // A fresh token for this merge, which SetDefault also cancels.
                partialAudioTokenSource = new CancellationTokenSource();
                CancellationToken token = partialAudioTokenSource.Token;
                // No OperateProgress is passed, so neither the poll nor the download shows a
                // percentage.
                await StartToCreateParialAudio(audioTaskId, null, 100, token);
                // The task is done, so it is dropped from the pending map and will not be resumed
                // when the task is loaded again.
                PartialAudioTaskids.Remove(TaskId);
                ShowPartialAudioConvert = false;
                ShowPartialAudioSuccess = true;
                // The point balance and equity are refreshed after a successful merge.
                ViewModelLocator.Instance.Main.AccountInfoVM.RefreshPoint();
                TranslateEquity.RetryConverting = false;
                TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
                return true;
            }
            catch (Exception ex)
            {
                // On cancellation it returns before the equity refresh and the RetryConverting
                // reset at the end.
                if (ex is TaskCanceledException || ex is OperationCanceledException)
                {
                    return false;
                }
                // On failure the control is hidden and the pending id is dropped, so a later load
                // does not resume a failed merge.
                ShowPartialAudioConvert = false;
                PartialAudioTaskids.Remove(TaskId);
                ShowPartialAudioFail = true;
                log.Error("An error occurred in StartToCreateParialAudio:", ex);
                string message = LangEx.Get("Failed");
                WebServerException webServerException = ex as WebServerException;
                if (webServerException != null)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    switch (webServerException.ErrorCode)
                    {
                        case "400":
                        case "500":
                        case "502":
                        case "503":
                        case "504":
                        case "-1":
                            message = LangEx.Get("ConvertFail5");
                            break;
                    }
                }
            }
            // Reached only after a failure that was not a cancellation.
            TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
            TranslateEquity.RetryConverting = false;
            return false;
        }
        /// <summary>
        /// Resumes a merge task that was started before. This only happens when the task still has
        /// unmerged subtitle changes.
        /// </summary>
        public async Task RefreshAudioTaskState()
        {
            // Resumes only when a merge id is stored for this task. The call below is not awaited,
            // so this method returns while polling continues.
            if (PartialAudioTaskids.Keys.Contains(TaskId))
            {
                if (videoTranslateData.subtitle_changed != 0)
                {
                    string audioTaskId = PartialAudioTaskids[TaskId];
                    StartToCreateParialAudio(audioTaskId);
                  
                }
            }
        }
        private void StyleSetCommandImpl(object obj)
        {
            SubtitleStyle subtitleStyle = obj as SubtitleStyle;
            if (subtitleStyle != null)
            {
                StyleSet(subtitleStyle);
            }
        }
        private void PlayCommandImpl(object obj)
        {
            // A null parameter throws InvalidCastException-free here, since casting null to a
            // class type gives null and the check below skips the seek.
            SubtitleInfo subtitleInfo = (SubtitleInfo)obj;
            if (subtitleInfo != null)
            {
                // For example, a BeginTime of 12000 ms seeks to 12 s plus PlayInterval / 1000.
                double progress = (subtitleInfo.BeginTime + AppSettings.PlayInterval) / 1000.0;//去掉刚好到0时就切到下一个字幕的问题
                SeekTo(progress);
            }
        }
        /// <summary>
        /// Requires a TextBox whose DataContext is a SubtitleInfo. It pauses, seeks to the line,
        /// makes that line and its paired target line the only editable rows, then focuses the box.
        /// </summary>
        private void EditCommandImpl(object obj)
        {
            PlayerVM?.Pause();
            TextBox textBox = obj as TextBox;
            // The edited TextBox must be bound to a SubtitleInfo. Its DataContext is used both to
            // seek and to mark the row editable.
            SubtitleInfo subtitleInfo = (SubtitleInfo)textBox.DataContext;
            PlayCommand?.Execute(subtitleInfo);
            SetEditState(subtitleInfo);

            if (subtitleInfo.OtherSubtitleInfo != null)
            {
                SetPreviewEditState(subtitleInfo.OtherSubtitleInfo);
            }
            textBox.Focus();
            // Puts the caret at the end so typing appends to the existing text.
            textBox.CaretIndex = textBox.Text.Length;
        }
        /// <summary>
        /// 试听
        /// </summary>
        /// <param name="item"></param>
        private void ListeningItemPlayCommandImpl(VoicesItem item)
        {
            if (item != null)
            {
                // Remembered so a later Stop resets this row's play flag.
                listeningItem = item;
                // The main player is paused whether the sample starts or stops.
                PlayerVM?.Pause();
                // ItemAuditionIsPlay has already been toggled by the bound control. True means
                // start playback, so every other item is cleared first and only one plays.
                if (item.ItemAuditionIsPlay)
                {
                    List<VoicesItem> voicesItems = VoicesItems.ToList();
                    if (voicesItems != null)
                    {
                        foreach (VoicesItem voicesItem in voicesItems)
                        {
                            voicesItem.ItemAuditionIsPlay = false;
                        }
                    }
                    item.ItemAuditionIsPlay = true;
                    try
                    {
                        // The end action clears the flag when the sample finishes by itself.
                        Play(item.url, () =>
                        {
                            item.ItemAuditionIsPlay = false;
                        });
                    }
                    catch (Exception ex)
                    {

                        Console.WriteLine($"无法播放音频: {ex.ToString()}");
                    }
                }
                else
                {
                    // Unchecking stops the sample. Stop also resets listeningItem, which is this
                    // item.
                    Stop();
                    item.ItemAuditionIsPlay = false;
                }
            }
        }
        private void FindReplaceCommandImpl()
        {
            PlayerVM?.Pause();
            // Opens find and replace over the origin TranslateInfo after pausing playback.
            FindAndReplaceHelper.Show(this, CurrentTranslate);
        }

        private async Task TranslateSingleSubtitleCommandImpl(object obj)
        {
            VoiceSubtitleInfo subtitleInfo = obj as VoiceSubtitleInfo;
            if (subtitleInfo != null)
            {
                await TranslateSingleSubtitle(subtitleInfo);
            }
        }
       
        private void ClickVioceItemCommandImpl(object obj)
        {
            VoicesItem voicesItem = obj as VoicesItem;
            if (voicesItem != null)
            {
                // In speaker mode voices are picked per speaker, so the global voice list ignores
                // clicks.
                if(HasSpeaker)
                {
                    return;
                }
                CurrentVoicesItem = voicesItem;
                // Shows the merge control with its border after the voice change.
                RefreshPartialAudioConvertVidib();
            }
        }
        private async void ClickSoundTypeCommandImpl(object obj)
        {
            string soundType = obj as string;
            if (!string.IsNullOrEmpty(soundType))
            {
                // IndexOf gives -1 for a type not in the list, and RefreshVoicesItems then loads
                // nothing.
                int index = SoundTypeItems.IndexOf(soundType);
                if (HasSpeaker)
                {
                    return;
                }
                SelectedSoundTypeIndex = index;
                // Loads the clicked type's voices into VoicesItems, from the cache when the type
                // and language were fetched before.
                await RefreshVoicesItems(SelectedSoundTypeIndex);
                // Looks the current voice up again so the selected item is the instance from the
                // newly loaded list. GetVoicesItem returns an empty item, never null, when the
                // voice is not found.
                VoicesItem voicesItem = await GetVoicesItem(CurrentVoicesItem.voice);
                if (voicesItem != null && voicesItem.voice != null)
                {
                    CurrentVoicesItem = voicesItem;
                }
                // Raised by hand so the CurrentVoicesItem handler runs even when the instance did
                // not change.
                RaisePropertyChanged("CurrentVoicesItem");
            }
        }
        private void MergeFailAnimationCommandImpl()
        {
            RefreshPartialAudioConvertVidib(false);
        }

        /// <summary>
        /// Turning identification on is refused for a loaded source over 1 h, while turning it off
        /// always applies. Equity is refreshed either way because RefreshEquity takes
        /// SpeakerIdentification, which follows the checkbox while no task exists.
        /// </summary>
        private void DistinguishCommandImpl(object obj)
        {
            // A null parameter counts as checked.
            var isChecked = Convert.ToBoolean(obj ?? true);
            if (isChecked)
            {
                if (HasSource)
                {
                    var totalDuration = SourceItem.InnerClipTime.Clip_duration * 1.0 / 1000.0 / 1000.0;
                    // Smart speaker identification is limited to 1 h (3600 s) of source.
                    if (totalDuration > 1 * 60 * 60)
                    {
                        MessageDialogHelper.Show(DialogType.Info, "", string.Format(LangEx.Get("IntelligentDifferentiationTip"), 1), LangEx.Get("OK"), null);
                        return;
                    }
                }
                HasSpeakerSelected = isChecked;
            }
            else
            {
                HasSpeakerSelected = isChecked;
            }
            TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
        }
        /// <summary>
        /// A user who is not logged in only sees the login window. The favourite is not changed.
        /// </summary>
        private void UpdateVoicefavoritesCommandImpl(object obj)
        {
            if (!VipInfo.IsLogin)
            {
                Passport.Instance.ShowLoginWindow();
                return;
            }
            VoicesItem voicesItem = obj as VoicesItem;
            if (voicesItem != null)
            {
                UpdateVoicefavoritesToServer(voicesItem);
            }
        }

        private async void ClickSpeakerCommandImpl(object obj)
        {
            SpeakerInfo speakerInfo = obj as SpeakerInfo;
            if (speakerInfo != null)
            {
                CurrentSpeakerInfo = speakerInfo;
                // PopupSubtitleInfo must be set by the popup before this command runs. The new
                // speaker and voice are then written to it and the preview subtitles are pushed to
                // the server.
                PopupSubtitleInfo.Speaker = speakerInfo.speaker;
                PopupSubtitleInfo.SpeakerTitle = speakerInfo.Title;
                PopupSubtitleInfo.Voice = speakerInfo.voice;
                // GetVoicesItem returns an empty item rather than null when the voice is not in
                // VoicesItems.
                PopupSubtitleInfo.VoicesItem = await GetVoicesItem(speakerInfo.voice);
                UpdateSubtitleToServer(1);
                // Shows the merge control with its border so the speaker change can be merged.
                RefreshPartialAudioConvertVidib();
            }
        }
        /// <summary>
        /// Translates one origin line into its paired target line (OtherSubtitleInfo) through the
        /// server. It then uploads the preview lines if the text changed and shows the merge
        /// control. A line without a pair is ignored. Failures are logged and only reset
        /// IsTranslating.
        /// </summary>
        public async Task TranslateSingleSubtitle(VoiceSubtitleInfo subtitleInfo)
        {
            try
            {
                if (subtitleInfo != null && subtitleInfo.OtherSubtitleInfo != null)
                {
                    // Kept so the result can be compared with it below.
                    var frontTargetText = subtitleInfo.OtherSubtitleInfo.Text;
                    var sourceText = subtitleInfo.Text;
                    // An empty source line clears the translation locally without calling the
                    // server.
                    if (string.IsNullOrEmpty(sourceText))
                    {
                        subtitleInfo.OtherSubtitleInfo.Text = "";
                    }
                    else
                    {
                        // Marks the row busy while the request runs. The catch clears the flag if
                        // the request or reading its result fails.
                        subtitleInfo.IsTranslating = true;
                        TranslateResultData info = await VideoTranslateServer.TranslateSingleSubtitle(TaskId, sourceText, ApiToen);
                        subtitleInfo.OtherSubtitleInfo.Text = info.result;
                        subtitleInfo.IsTranslating = false;
                        // Equity is refreshed after each server translation of a line.
                        TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
                    }
                    // The server is only updated when the translated text actually changed.
                    if(frontTargetText != subtitleInfo.OtherSubtitleInfo.Text)
                    {
                        UpdateSubtitleToServer(1);
                    }
                    RefreshPartialAudioConvertVidib();
                }
            }
            catch (Exception ex)
            {
                if (subtitleInfo != null)
                {
                    subtitleInfo.IsTranslating = false;
                }
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
                log.Error("TranslateSingleSubtitle error", ex);
            }
        }
        /// <summary>
        /// Opens an existing task. It fetches the task, loads subtitles and tracks, downloads the
        /// video into the temp folder unless it is already there, probes it, imports it without a
        /// reset and rebuilds the preview. It returns true only when every step succeeded.
        /// </summary>
        public async override Task<bool> LoadVideoTranslateInfo(string taskId)
        {
            try
            {
                // Progress stages: 0 to 5 for fetching the task, 5 to 27 for the audio download,
                // 27 to 77 for the video download, 77 to 92 for the media check, and 92 to 100 for
                // import and preview.
                ConvertProgress.Progress = 0;

                // Binds to ConvertProgress.Progress with this instance as Source, so every stage
                // below moves the dialog's bar.
                dialog = new ProgressDialog();
                dialog.SetBinding(ProgressDialog.ProgressProperty, new Binding("ConvertProgress.Progress") { Source = this });
                dialog.Text = LangEx.Get("FileLoading");
                // Closing the dialog only sets isCancel. The steps below keep running.
                dialog.Closed += () =>
                {
                    isCancel = true;
                };
                dialog.Show();
                VideoTranslateData translateInfo = await VideoTranslateServer.GetVideoTranslateResult(taskId, ApiToen);
                // A null task closes the dialog and returns false without a message.
                if (translateInfo == null)
                {
                    dialog.Close();
                    return false;
                }
                ConvertProgress.Progress = 5;
                // A task with no video URL or no translated subtitles cannot be opened, so it
                // takes the generic failure path.
                if (string.IsNullOrEmpty(translateInfo.vod_url) || translateInfo.translation_subtitles == null)
                {
                    // An InvalidOperationException with an empty message goes to the catch, which
                    // shows a failure but keeps the current screen, since only "DownFileFaile"
                    // resets it.
                    throw new InvalidOperationException("");
                }
                var videoUrl = translateInfo.vod_url;
                // The video is cached under the last segment of the URL path. A path ending in "/"
                // gives an empty name and fails below.
                var videoName = Path.GetFileName(new Uri(videoUrl).LocalPath);
                if (string.IsNullOrEmpty(videoName))
                {
                    throw new InvalidOperationException("");
                }

                // The task data is loaded before the media downloads, so TaskId and the subtitles
                // are in place even if a download fails later.
                LoadVideoTranslateData(translateInfo);
                TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
                SubtitleView?.Refresh();
                // Same track handling as in ConvertCommandImpl, but no cancellation token is
                // passed.
                if (!string.IsNullOrEmpty(VideoTranslateData.audio_url))
                {
                    var audioUrl = VideoTranslateData.audio_url;
                    CurrentPartialAudioItem = await DownloadAudioWithDeal(audioUrl, p =>
                    {
                        // Maps download 0 to 100 onto 5 to 27. For example, p = 50 gives 5 + 11 =
                        // 16.
                        Application.Current.Dispatcher.Invoke(() => ConvertProgress.Progress = (int)(5 + p * 0.22));
                    });
                    var bgmUrl = VideoTranslateData.bgm_url;
                    // The background track reports no progress, so the bar jumps to 27 afterwards.
                    BgmAudioItem = await DownloadAudioWithDeal(bgmUrl);
                }
                ConvertProgress.Progress = 27;
                // The folder is created on first use and shared by every loaded task.
                string dir = Path.Combine(App.TempDir, "VideoTranslate");
                if (!Directory.Exists(dir))
                {
                    Directory.CreateDirectory(dir);
                }
                string filePath = Path.Combine(dir, videoName);
                // A file already in the temp folder under the same name is reused without
                // downloading.
                if (!File.Exists(filePath))
                {
                    // For example, p = 50 gives 27 + 25 = 52.
                    bool isSuccess = await VideoTranslateHelper.Download(videoUrl, filePath, p => Application.Current.Dispatcher.Invoke(() => ConvertProgress.Progress = (int)(27 + p * 0.5)));
                    if (!isSuccess)
                    {
                        ConvertProgress.IsOperating = false;
                        throw new InvalidOperationException("DownFileFaile");
                    }
                }
                ConvertProgress.Progress = 77;

                // The media probe runs inside the action while the callback moves the bar.
                await VideoTranslateHelper.StartWithProgress(new Action(() =>
                {
                    var mediaInfo = new ConvertTask(filePath);
                    var isOk = ConvertTask.CheckInputMedia(mediaInfo);
                }), p =>
                {
                    // Maps 0 to 100 onto 77 to 92. The trailing 500 is passed to StartWithProgress
                    // as shown.
                    ConvertProgress.Progress = (int)(77 + p * 0.15);
                }, 500);
                ConvertProgress.Progress = 92;
                // Video files become a VideoItem and anything else an AudioItem. ImportFile below
                // sets SourceItem and so ScreenHeight. The Bottom step after it reads the raw
                // vertical_position, not SegmentStyle.Bottom, so a value that
                // LoadVideoTranslateData already scaled is not scaled twice.
                var descriptionVideo = new DescriptionVideo(filePath);
                TrackItem trackItem;
                if (descriptionVideo.MediaType == Media.Editing.MediaType.Video)
                {
                    trackItem = new VideoItem(descriptionVideo);
                }
                else
                {
                    trackItem = new AudioItem(descriptionVideo);
                }
                // setDefault is false so the subtitles and audio loaded above are kept.
                ImportFile(trackItem, false);
                // The style was read before the video gave its height (ScreenHeight), so Bottom is
                // set now from the service's percentage of it.
                SegmentStyle.Bottom = Math.Round(VideoTranslateData.subtitle_styles.vertical_position / 100.0 * ScreenHeight, 2);
                ConvertProgress.Progress = 95;
                double progress = 0;
                var firstItem = SubtitleList.FirstOrDefault();
                if (firstItem != null)
                {
                    progress = (firstItem.BeginTime + AppSettings.PlayInterval) / 1000.0;//去掉刚好到0时就切到下一个字幕的问题
                }
                // Starts paused just after the first line begins.
                SetPreview(false, progress);
                SetPreviewAss();
                RaisePropertyChanged("HasSubtitle");
                ConvertProgress.Progress = 100;
                dialog.Close();
                return true;
            }
            catch (Exception ex)
            {
                // Every failure closes the dialog, logs the error and shows one generic message.
                dialog.Close();
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
                log.Error("ClickRecordItemCommandImpl error", ex);
                ConvertFailDialog.ShowDialog(LangEx.Get("Failed"), "", LangEx.Get("OK"), false);
                // Only a failed video download resets the screen. Other failures leave the loaded
                // data in place.
                if (ex.Message == "DownFileFaile")
                {
                    SetDefault(false);
                }
            }
            // Reached only from the catch.
            return false;
        }
        /// <summary>
        /// Builds the origin and target TranslateInfo from a server task and sets up speakers,
        /// voice, style and display options. canOperate stays false until the end, so the property
        /// handlers in RaisePropertyChanged do not push server updates or refresh previews while
        /// loading.
        /// </summary>
        public void LoadVideoTranslateData(VideoTranslateData videoTranslateData)
        {
            // Returns at once on null, leaving the screen unchanged.
            if (videoTranslateData == null)
            {
                return;
            }
            // Set first, so each property change below skips its server side effects until the
            // last step.
            canOperate = false;
            VideoTranslateData = videoTranslateData;
            // Emptied before adding, so origin lands at index 0 and target at index 1.
            TranslateInfos.Clear();
            TranslateInfo originTranslateInfo = new TranslateInfo()
            {
                Lang = videoTranslateData.origin_lang,
                SubtitleList = VideoTranslateHelper.toSubtitleInfos(VideoTranslateHelper.ToSubtitles(videoTranslateData.origin_subtitles))

            };
            TranslateInfos.Add(originTranslateInfo);
            // CurrentTranslate points at the origin, so HasSubtitle and find and replace work on
            // origin lines.
            CurrentTranslate = originTranslateInfo;
            CurrentTranslate.IsDouble = true;

            // The target side comes from translation_subtitles in translation_lang.
            TranslateInfo targetTranslateInfo = new TranslateInfo()
            {
                Lang = videoTranslateData.translation_lang,
                SubtitleList = VideoTranslateHelper.toSubtitleInfos(VideoTranslateHelper.ToSubtitles(videoTranslateData.translation_subtitles))
            };

            TranslateInfos.Add(targetTranslateInfo);
            // Pairs origin and target lines before the lists are copied, so SubtitleList only
            // holds origin lines that have a matching target.
            DealWithSubtitles(originTranslateInfo, targetTranslateInfo);
            // Cleared and refilled in place so SubtitleView and the bindings keep the same list
            // object.
            SubtitleList.Clear();
            SubtitleList.AddRange(VideoTranslateHelper.toVoiceSubtitleInfos(CurrentTranslate?.SubtitleList));
            PreviewSubtitleList.Clear();
            PreviewSubtitleList.AddRange(VideoTranslateHelper.toVoiceSubtitleInfos(targetTranslateInfo?.SubtitleList));

            // Must be set before CurrentTargetLang is raised below, because that handler reads and
            // clears it.
            canRefreshVoiceInSubtitle = true;
            HasSpeaker = videoTranslateData.speaker_identification == 1;
            // Each line is expected to be a VoiceSubtitleInfo, because the cast result is used
            // without a null check. For example, an origin in "ja" gets limits of 50 and 12, and
            // one in "en" gets 150 and 25.
            originTranslateInfo.SubtitleList.ForEach(o => {
                var info = o as VoiceSubtitleInfo;
                info.MaxInputLength = GetTextLimitLength(originTranslateInfo.Lang, 0);
                info.MaxTipInputLength = GetTextLimitLength(originTranslateInfo.Lang, 1);
                // Only speaker mode needs HasSpeaker on each subtitle.
                if (HasSpeaker)//只有说话人音色需要这个属性
                {
                    info.HasSpeaker = true;
                }
            });
            // SpeakerInfos is not emptied here. SetDefault is what clears it.
            if (HasSpeaker)
            {
                if (videoTranslateData.speakers != null)
                {
                    videoTranslateData.speakers.ForEach(o =>
                    {
                        var speakerInfo = new SpeakerInfo() { speaker = o.speaker, voice = o.voice, Volume = o.volume, language_local_code= o.language_local_code, Title = o.title };
                        // An untitled speaker gets the localized base name plus SpeakerIndex + 1,
                        // so index 0 ends in 1.
                        if (string.IsNullOrEmpty(speakerInfo.Title))
                        {
                            speakerInfo.Title = LangEx.Get("SpeakerName") + (speakerInfo.SpeakerIndex + 1);
                        }
                        SpeakerInfos.Add(speakerInfo);
                    });
                }
            }
            targetTranslateInfo.SubtitleList.ForEach(o => {
                var info = o as VoiceSubtitleInfo;
                info.MaxInputLength = GetTextLimitLength(targetTranslateInfo.Lang, 0);
                info.MaxTipInputLength = GetTextLimitLength(targetTranslateInfo.Lang, 1);
                if (HasSpeaker)
                {
                    //自动判断并设置说话人的音色
                    var speakerInfo = SpeakerInfos.FirstOrDefault(s => s.speaker == info.Speaker);
                    // Subtitles that already have a voice keep it. Only empty ones inherit the
                    // speaker's voice and volume.
                    if (speakerInfo != null)
                    {
                        info.SpeakerTitle = speakerInfo.Title;
                        if (string.IsNullOrEmpty(info.Voice))
                        {
                            info.Voice = speakerInfo.voice;
                            info.Volume = speakerInfo.Volume;
                        }
                    }
                }
            });
            // A null origin code becomes empty.
            CurrentSourceLang = videoTranslateData.origin_lang ?? "";

            var cLang = videoTranslateData.translation_lang;
            // When the language is unchanged, Set would not raise, so the event is raised by hand
            // to still run the language-change handling (voice reload and subtitle voice refresh).
            if (cLang == CurrentTargetLang)
            {
                RaisePropertyChanged("CurrentTargetLang");
            }
            else
            {
                CurrentTargetLang = cLang;
            }
            if (HasSpeaker)
            {
                // In speaker mode the first preview subtitle's voice and volume become the
                // displayed defaults.
                var s = PreviewSubtitleList.FirstOrDefault();//自编辑style的针对性音色其他的加入以后不会改变
                if (s != null)
                {
                    // The cast to int drops any fraction of the line's volume.
                    Volume = (int)s.Volume;
                    VoiceName = s.Voice;
                    // May find nothing while VoicesItems still holds the previous language's
                    // voices. The reload started by the CurrentTargetLang handler then selects
                    // VoiceName through RefreshVoicesItems.
                    CurrentVoicesItem = VoicesItems.FirstOrDefault(o => o.voice == VoiceName);
                }
            }
            else
            {
                // Without speakers, the task's own volume and voice become the current choice.
                Volume = videoTranslateData.volume;
                VoiceName = videoTranslateData.voice;
                CurrentVoicesItem = VoicesItems.FirstOrDefault(o => o.voice == VoiceName);
            }

            // Assigning through the setter hooks SegmentStylePropertyChanged to the new style. The
            // Bottom change below therefore only redraws the selected line, because Bottom changes
            // are never uploaded.
            SegmentStyle = VideoTranslateHelper.SegmentStyle(videoTranslateData.subtitle_styles);
            // 1 is the initial height and 0 comes from an empty SourceSize. In both cases the
            // conversion is skipped, and LoadVideoTranslateInfo sets Bottom after its import
            // instead.
            if (ScreenHeight != 1 && !(ScreenHeight == 0))
            {
                // Bottom arrives as a percentage of the frame height and is stored in pixels. For
                // example, 10 on a 720 px frame gives 72.
                SegmentStyle.Bottom = Math.Round(SegmentStyle.Bottom * 1.0 / 100.0 * ScreenHeight, 2);
            }
            // Cleared so voice lists for this task's language are fetched again.
            VoicesTypeDic.Clear();
            originLangName = LangHelper.GetConvertName(originTranslateInfo.Lang);
            targetLangName = LangHelper.GetConvertName(targetTranslateInfo.Lang);
            // audio_type 0 means the dubbed audio, and 1 means the original.
            IsPlayTranslateAudio = videoTranslateData.audio_type == 0;
            PlayAudioDisplays.Clear();
            PlayAudioDisplays.Add(new DisplayInfo() { Type = 0, BValue = true, Display = LangEx.Get("TranslateAudio") + "(" + targetLangName + ")" });
            PlayAudioDisplays.Add(new DisplayInfo() { Type = 1, BValue = false, Display = LangEx.Get("OriginAudio") + "(" + originLangName + ")" });
            // Raised again so bindings update even when the value was unchanged. The handler case
            // returns early because canOperate is still false.
            RaisePropertyChanged("IsPlayTranslateAudio");

            SubtitleLangDisplays.Clear();
            SubtitleLangDisplays.Add(new SubtitleLangDisplay() { Type = 2, LangDisplay = LangEx.Get("TargetSubtitle") + "(" + targetLangName + ")" });
            SubtitleLangDisplays.Add(new SubtitleLangDisplay() { Type = 1, LangDisplay = LangEx.Get("OriginSubtitle") + "(" + originLangName + ")" });
            SubtitleLangDisplays.Add(new SubtitleLangDisplay() { Type = 3, LangDisplay = LangEx.Get("DoubleSubtitle2") + "(" + originLangName + "+" + targetLangName + ")" });
            SubtitleLangDisplays.Add(new SubtitleLangDisplay() { Type = 0, LangDisplay = LangEx.Get("NotShowSubtitle") });

            // Raised again explicitly, but canOperate is still false, so the handler skips the
            // server update.
            PreviewSutitleType = videoTranslateData.subtitle_type;
            RaisePropertyChanged("PreviewSutitleType");
            // A non-zero subtitle_changed means edits that are not yet merged into the dubbed
            // audio.
            if (videoTranslateData.subtitle_changed != 0)
            {
                // Unmerged subtitle edits exist, so the merge prompt is shown and any pending
                // merge task is resumed.
                RefreshPartialAudioConvertVidib();
                RefreshAudioTaskState();
            }
            else
            {
                // Otherwise no merge is pending for this task.
                PartialAudioTaskids.Remove(TaskId);
            }

            TranslateEquity.Duration = videoTranslateData.duration;

            // From here on, property changes reach the server again.
            canOperate = true;
        }

        private void serverPropertyChanged(string propertyName)
        {
            switch (propertyName)
            {
                case "Progress":
                    // Keeps the subtitle list scrolled to the line being played.
                    ScrollToItem(Progress);
                    break;
                case "Playing":
                    // When the main player starts, the voice sample stops so two sounds do not
                    // overlap.
                    if (PlayerVM?.PlayerServer?.Playing ?? false)
                    {
                        Stop();
                    }
                    break;
            }
        }
        /// <summary>
        /// Does nothing while the view has not set HostControl.
        /// </summary>
        public void ScrollToItem(double progress)
        {
            if (HostControl != null)
            {
                HostControl.ScrollToItem(progress);
            }
        }

        // The view calls these without an argument: no row is edited, the source side is uploaded.
        public void SetEditState() => SetEditState(null);
        public void SetPreviewEditState() => SetPreviewEditState(null);
        public void UpdateSubtitleToServer() => UpdateSubtitleToServer(0);
        public void SetEditState(SubtitleInfo subtitleInfo)
        {
            // Only one subtitle row is editable at a time.
            SubtitleList.Where(o => o.CanInput).ToList().ForEach(o => o.CanInput = false);
            if (subtitleInfo != null)
            {
                subtitleInfo.CanInput = true;
            }
        }
        public void SetPreviewEditState(SubtitleInfo subtitleInfo)
        {
            PreviewSubtitleList.Where(o => o.CanInput).ToList().ForEach(o => o.CanInput = false);
            if (subtitleInfo != null)
            {
                subtitleInfo.CanInput = true;
            }
            else
            {
                // Null means editing ended, so the preview subtitles are rebuilt without
                // recalculating sizes.
                SetPreviewAss(false);
            }
        }
        /// <summary>
        /// When judgeCalculateSize is true and a background is shown, it checks for lines that
        /// still need measuring. For example, with the background on, a line with text "Hi" and
        /// AssWidth 0 gives SetCacheAss(true), and with every line sized it gives
        /// SetCacheAss(false), which reuses the sizes. Without judging, SetCacheAss runs with its
        /// default of true.
        /// </summary>
        private void StyleChanged(bool judgeCalculateSize = true)
        {
            if (judgeCalculateSize)
            {
                bool hasNoSize = false;
                if (!IsSingleBackgroud)
                {
                    //对话框背景需要计算一个宽高
                    if (SubtitleList.Any(o => (o.AssWidth <= 0 || o.AssHeight <= 0) && o.FinalText != ""))
                    {
                        hasNoSize = true;
                    }
                }

                SetCacheAss(hasNoSize);
            }
            else
            {
                SetCacheAss();
            }
        }
        private void SegmentStylePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (canRefresh)
            {
                // With no source or no font yet there is nothing to draw, so the change is
                // ignored.
                if (SourceItem == null || SegmentStyle.FontFamily == null)
                {
                    return;
                }
                // Position and spacing changes only re-render the selected subtitle and are not
                // sent to the server from here.
                if (e != null && (e.PropertyName == "Bottom" || e.PropertyName == "TextSpace"))
                {
                    var si = SubtitleList.FirstOrDefault(o => o.IsSelected);
                    if (si != null)
                    {
                        SetCacheAss(si);
                    }
                    return;
                }
                if (e != null)
                {
                    // The listed properties go through StyleChanged, which decides whether to
                    // measure again. Any other property redraws with sizes recalculated.
                    switch (e.PropertyName)
                    {
                        case "Foreground":
                        case "TextOpacity":
                        case "Alignment":
                        case "IsBold":
                        case "IsItalic":
                        case "IsUnderline":
                        case "ShowBackground":
                        case "BackgroundOpacity":
                            StyleChanged();
                            break;
                        default:
                            SetCacheAss();
                            break;
                    }
                    // Every named change outside the Bottom and TextSpace branch is uploaded after
                    // the redraw.
                    UpdateSubtitleStyleToServer();
                }
                else
                {
                    // A change raised with null arguments only redraws.
                    SetCacheAss();
                }
            }
        }
        /// <summary>
        /// Side effects of property changes. This is async void, so awaited steps finish after the
        /// caller has returned.
        /// </summary>
        public override async void RaisePropertyChanged([CallerMemberName]string propertyName = null)
        {
            // Base first, so bindings see the new value before the side effects below run.
            base.RaisePropertyChanged(propertyName);
            switch (propertyName)
            {
                case "PreviewSutitleType":
                    if (!canOperate)
                    {
                        return;
                    }
                    // Type 0 clears the overlay rather than drawing an empty list.
                    if (PreviewSutitleType == 0)
                    {
                        AssCommon.SetEmptyAss();
                    }
                    else
                    {
                        SetPreviewAss();
                    }
                    // Each change of subtitle display type is saved to the task on the server.
                    UpdateSubtitleLangDisplayToServer(TaskId, PreviewSutitleType, ApiToen);
                    break;
                case "CurrentPreviewSubtitle":
                    if (!HasSpeaker)
                    {
                        return;
                    }
                    // In speaker mode, selecting a preview subtitle shows that subtitle's own
                    // voice and volume.
                    CurrentVoicesItem = CurrentPreviewSubtitle.VoicesItem;
                    Volume = (int)CurrentPreviewSubtitle.Volume;
                    break;
                case "IsPlayTranslateAudio":
                    if (!canOperate)
                    {
                        return;
                    }
                    // The server is told the audio type before the preview is rebuilt with the
                    // matching tracks.
                    UpdateTranslateAudioTypeToServer();
                    SetPreview();
                    break;
                case "SourceItem":
                    if (SourceItem == null)
                    {
                        break;
                    }
                    // For example, 720 for any audio source, since SourceSize is fixed at 1280x720
                    // for audio.
                    ScreenHeight = SourceSize.Height;
                    break;
                case "CurrentVoicesItem":
                    if (CurrentVoicesItem != null)
                    {
                        if (!HasSubtitle)
                        {
                            // Only before subtitles exist does the choice become the default that
                            // SetDefault(true) restores.
                            FrontVoiceName = CurrentVoicesItem.voice;
                        }
                        VoiceName = CurrentVoicesItem.voice;
                    }
                    // Both exits end the case, so nothing more happens for a voice change.
                    if (!canOperate || HasSpeaker || !HasSubtitle)
                    {
                        return;
                    }
                    break;
                case "CurrentSourceLang":
                    CurrentSourceLangName = SourceLangs.FirstOrDefault(o => o.Code == CurrentSourceLang)?.Title ?? "";
                    break;
                // Looks up the display name for the new code, or empty when it is not in
                // TargetLangs.
                case "CurrentTargetLang":
                    CurrentTargetLangName = TargetLangs.FirstOrDefault(o => o.Code == CurrentTargetLang)?.Title ?? "";
                    if (!HasSubtitle)
                    {
                        FrontTargetLang = CurrentTargetLang;
                    }
                    SelectedSoundTypeIndex = 0;
                    // Changing the target language invalidates the voice list, so the selection is
                    // cleared and reloaded for the new language.
                    CurrentVoicesItem = null;
                    // Awaits the reload of sound types and voices for the new language. The rest
                    // of this case runs only after that completes.
                    await RefreshSoundInfo();
                    // Per-subtitle voices are refreshed only once after a speaker task loads,
                    // because LoadVideoTranslateData sets this flag and it is cleared right below.
                    if (!(canRefreshVoiceInSubtitle && HasSpeaker))
                    {
                        return;
                    }
                    canRefreshVoiceInSubtitle = false;
                    // Each line's voice lookup runs as its own async lambda, so this case finishes
                    // before they do.
                    PreviewSubtitleList.ForEach(async item =>
                    {
                        item.SoundTypeIndex = 0;
                        item.VoicesItem = await GetVoicesItem(item.Voice);
                    });
                    break;
                case "ShowPartialAudioSuccess":
                    if (!ShowPartialAudioSuccess)
                    {
                        return;
                    }
                    // These flags are self-resetting triggers. Each raise with true starts the
                    // view animation once and then returns the flag to false.
                    ShowPartialAudioSuccess = false;
                    break;
                case "ShowPartialAudioFail":
                    if (!ShowPartialAudioFail)
                    {
                        return;
                    }
                    ShowPartialAudioFail = false;
                    break;
                case "SourceFilterText":
                    // Raising CurrentSourceLang here also refreshes CurrentSourceLangName after
                    // the filter changes.
                    SourceLangsView.Refresh();
                    RaisePropertyChanged("CurrentSourceLang");
                    break;
                case "TargetFilterText":
                    TargetLangsView.Refresh();
                    RaisePropertyChanged("CurrentTargetLangName");
                    break;
            }
        }
        /// <summary>
        /// Polls the merge task and then downloads the merged audio. The first half of
        /// totalProgress is polling and the second half is downloading. With operateProgress at 0
        /// and totalProgress 100, poll p = 40 shows 20 and download p = 40 shows 50 + 20 = 70.
        /// </summary>
        public async Task StartToCreateParialAudio(string audioTaskId, OperateProgress operateProgress = null, int totalProgress = 100, CancellationToken cancellationToken = default(CancellationToken))
        {
            // Progress is offset from operateProgress's value at the start. With null, no progress
            // is shown.
            double startProgress = 0;
            if (operateProgress != null)
            {
                startProgress = operateProgress.Progress;
            }
            // totalProgress 100 gives a factor of 1.0, and 50 gives 0.5.
            var persent = Math.Round(totalProgress / 100.0, 2);
            // An empty id creates a new merge task on the server for the current TaskId.
            if (audioTaskId == "")
            {
                audioTaskId = await VideoTranslateServer.CreateParialTranslateAudioTask(TaskId, ApiToen);
            }

            // Remove then Add overwrites any earlier id, because Add throws on a duplicate key.
            PartialAudioTaskids.Remove(TaskId);
            PartialAudioTaskids.Add(TaskId, audioTaskId);
            var translateResultData = await VideoTranslateServer.GetVideoTranslateAudioTaskResult(audioTaskId, ApiToen, p =>
            {
                if (operateProgress != null)
                {
                    Application.Current.Dispatcher.Invoke(() => operateProgress.Progress = (int)(startProgress + p * persent * 0.5));
                }
            }, cancellationToken);
            // A null result leaves the dubbed audio and the preview as they were, and the method
            // returns normally.
            if (translateResultData != null)
            {
                // The merged track replaces the dubbed voice track.
                CurrentPartialAudioItem = await DownloadAudioWithDeal(translateResultData.result, p =>
                {
                    if (operateProgress != null)
                    {
                        Application.Current.Dispatcher.Invoke(() => operateProgress.Progress = (int)(startProgress + totalProgress / 2 + p * persent * 0.5));
                    }
                }, cancellationToken);
                // After merging, preview switches to the dubbed audio. The setter also triggers
                // the server audio-type update when canOperate is true.
                IsPlayTranslateAudio = true;
                SetPreview();
            }
        }
        public async Task<AudioItem> DownloadAudioWithDeal(string url, Action<int> progressChanged = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            var path = await DownloadAudio(url, progressChanged, cancellationToken);
            // An empty path means the download failed, so null is returned instead of an
            // AudioItem.
            if (path != "")
            {
                DescriptionVideo dv = new DescriptionVideo(path);
                AudioItem audioItem = new AudioItem(dv);
                return audioItem;
            }
            return null;
        }

        /// <summary>
        /// Saves into the temp AudioTranslate folder under the URL path's file name, and returns ""
        /// when the download fails. The url must be absolute, since new Uri parses it.
        /// </summary>
        public async Task<string> DownloadAudio(string url, Action<int> progressChanged = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            // The cache key is the file name from the URL path. A file with the same name in the
            // temp folder is returned without downloading.
            var fileName = Path.GetFileName(new Uri(url).LocalPath);
            string dir = Path.Combine(App.TempDir, "AudioTranslate");
            if (!Directory.Exists(dir))
            {
                Directory.CreateDirectory(dir);
            }
            string path = Path.Combine(App.TempDir, "AudioTranslate", fileName);
            if (File.Exists(path))
            {
                return path;
            }
            else
            {
                if (await VideoTranslateHelper.Download(url, path, progressChanged, cancellationToken))
                {
                    return path;
                }
            }
            return "";
        }
        /// <summary>
        /// Pairs each origin line with the target line that has exactly the same begin and end
        /// time. Unmatched origin lines are removed from origin. Target is left as it is. If either
        /// list is empty, nothing changes.
        /// </summary>
        public void DealWithSubtitles(TranslateInfo origin, TranslateInfo target)
        {
            // For example, origin 1000–2000 with a target at 1000–2000 is paired, while origin
            // 2000–3000 with only a target at 2000–3100 is removed. IsDouble is also cleared on
            // every origin line it visits.
            if (origin != null && target != null)
            {
                if (origin.SubtitleList.Count == 0 || target.SubtitleList.Count == 0)
                {
                    return;
                }
                var originList = origin.SubtitleList;
                var targetList = target.SubtitleList;
                var delSubtitleInfos = new List<SubtitleInfo>();
                originList.ForEach(item =>
                {
                    item.IsDouble = false;
                    var tg = targetList.FirstOrDefault(o => o.BeginTime == item.BeginTime && o.EndTime == item.EndTime);
                    if (tg != null)
                    {
                        item.OtherSubtitleInfo = targetList.FirstOrDefault(o => o.BeginTime == item.BeginTime && o.EndTime == item.EndTime);
                    }
                    else
                    {
                        delSubtitleInfos.Add(item);
                    }
                });
                // Lines are removed after the loop, because List<T>.ForEach throws if the list
                // changes during it.
                delSubtitleInfos.ForEach(item =>
                {
                    origin.SubtitleList.Remove(item);
                });
            }
        }
        /// <summary>
        /// Fetches the categories for the current target language, named in the UI language. On
        /// success the list is replaced and index 0 selected. On failure the old list stays.
        /// </summary>
        public async Task RefreshSoundTypeInfo()
        {
            try
            {
                SoundCategoriesData soundCategoriesData = await VideoTranslateServer.GetTranslationSoundTypesAsync(CurrentTargetLang, Lang.GetLangCode(AppSettings.Language), ApiToen);
                if (soundCategoriesData != null)
                {
                    SoundTypeItems.Clear();
                    soundCategoriesData.categories.ForEach(item =>
                    {
                        SoundTypeItems.Add(item);
                    });
                    SelectedSoundTypeIndex = 0;
                    // Raised by hand for the case where the index was already 0.
                    RaisePropertyChanged("SelectedSoundTypeIndex");
                }
            }
            catch (Exception ex)
            {
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    log.Error("GetTranslationSoundTypesAsync error", ex);
                }
            }
        }
        /// <summary>
        /// Loads the list for SelectedSoundTypeIndex and then selects a voice. The int overload
        /// only loads.
        /// </summary>
        public async Task RefreshVoicesItems()
        {
            // An out-of-range index resets to 0 and returns without loading voices.
            if (SelectedSoundTypeIndex < 0 || SelectedSoundTypeIndex >= SoundTypeItems.Count)//声音类型异常
            {
                SelectedSoundTypeIndex = 0;
                return;
            }
            string soundType = SoundTypeItems[SelectedSoundTypeIndex];
            // Voice lists are cached per sound type and target language. For example, a type with
            // "en" is cached apart from the same type with "ja".
            string soundTypeKey = soundType + CurrentTargetLang;
            if (VoicesTypeDic.ContainsKey(soundTypeKey))
            {
                VoicesItems.Clear();
                VoicesTypeDic[soundTypeKey].ForEach(item =>
                {
                    VoicesItems.Add(item);
                });
            }
            else
            {
                // A null result (no token or a failed request) leaves VoicesItems unchanged and
                // caches nothing, so the next call tries again.
                List<VoicesItem> voicesItems = await GetVoiceItems(soundType);
                if (voicesItems != null)
                {
                    VoicesItems.Clear();
                    voicesItems.ForEach(item =>
                    {
                        VoicesItems.Add(item);
                    });
                    VoicesTypeDic[soundTypeKey] = voicesItems;
                }
            }

            // Keeps the remembered voice when the new list has it. Otherwise it falls back to the
            // first voice below.
            if (VoiceName != "")
            {
                var voicesItem = VoicesItems.FirstOrDefault(o => o.voice == VoiceName);
                if (voicesItem != null)
                {
                    CurrentVoicesItem = voicesItem;
                }
            }
            if (CurrentVoicesItem == null)
            {
                CurrentVoicesItem = VoicesItems.FirstOrDefault();
            }
            // Raised even when unchanged so the CurrentVoicesItem handler runs.
            RaisePropertyChanged("CurrentVoicesItem");
        }
        public async Task RefreshVoicesItems(int soundTypeIndex)
        {
            // Resetting the parameter has no effect outside. An invalid index simply loads
            // nothing.
            if (soundTypeIndex < 0 || soundTypeIndex >= SoundTypeItems.Count)//声音类型异常
            {
                soundTypeIndex = 0;
                return;
            }
            string soundType = SoundTypeItems[soundTypeIndex];
            string soundTypeKey = soundType + CurrentTargetLang;
            if (VoicesTypeDic.ContainsKey(soundTypeKey))
            {
                VoicesItems.Clear();
                VoicesTypeDic[soundTypeKey].ForEach(item =>
                {
                    VoicesItems.Add(item);
                });
            }
            else
            {
                List<VoicesItem> voicesItems = await GetVoiceItems(soundType);
                if (voicesItems != null)
                {
                    VoicesItems.Clear();
                    voicesItems.ForEach(item =>
                    {
                        VoicesItems.Add(item);
                    });
                    VoicesTypeDic[soundTypeKey] = voicesItems;
                }
            }
        }
        /// <summary>
        /// Fills the cache for the first sound type if needed, then matches the name against the
        /// shown VoicesItems. An empty name goes straight to the empty item.
        /// </summary>
        public async Task<VoicesItem> GetVoicesItem(string voiceName)
        {
            var voicesItems = new List<VoicesItem>();
            // Requires at least one sound type. It fills the cache for the first type, but the
            // match below searches the currently shown VoicesItems.
            string soundType = SoundTypeItems[0];
            string soundTypeKey = soundType + CurrentTargetLang;
            if (VoicesTypeDic.ContainsKey(soundTypeKey))
            {
                voicesItems.AddRange(VoicesTypeDic[soundTypeKey]);
            }
            else
            {
                List<VoicesItem> voicesItems2 = await GetVoiceItems(soundType);
                if (voicesItems2 != null)
                {
                    VoicesTypeDic[soundTypeKey] = voicesItems2;
                }
                voicesItems.AddRange(voicesItems2 ?? new List<VoicesItem>());
            }
            if (voiceName != "")
            {
                var voicesItem = VoicesItems.FirstOrDefault(o => o.voice == voiceName);
                if (voicesItem != null)
                {
                    return voicesItem;
                }
            }
            // Returns an empty item rather than null when the name is not in VoicesItems. Callers
            // check voice for null.
            return new VoicesItem();
        }
        /// <summary>
        /// The anonymous object is turned into a query string, with its fields passed as shown.
        /// Returns null after logging when the request fails.
        /// </summary>
        public async Task<List<VoicesItem>> GetVoiceItems(string soundType)
        {
            // Without a login token no request is made, and null means "no list".
            if (string.IsNullOrEmpty(ApiToen))
            {
                return null;
            }
            var param = new
            {
                category = soundType,
                device = Lang.GetLangCode(AppSettings.Language),
                lang = Lang.GetLangCode(AppSettings.Language),
                source_lang = CurrentTargetLang,
                story = soundType,
                page_size = 2,
                page = 0
            };
            var para = VideoTranslateHelper.ToQueryString(param);
            try
            {
                VoicesData voicesData = await VideoTranslateServer.GetVoicesAsync(para, ApiToen);
                if (voicesData != null)
                {
                    return voicesData.items;
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return null;
        }
        public async Task RefreshTranslateLangs()
        {
            try
            {
                // Fetches the language list in the UI language.
                List<TranslateLangInfo> translateLangs = await VideoTranslateServer.GetVideoTranslateLangs(Lang.GetLangCode(AppSettings.Language), ApiToen);
                if (translateLangs != null && translateLangs.Count > 0)
                {
                    SourceLangs.Clear();
                    TargetLangs.Clear();
                    // Source languages get an extra first entry with an empty code. Target
                    // languages do not.
                    SourceLangs.Add(new TranslateLangInfo() { Code = "", Title = LangEx.Get("convertSource") });
                    translateLangs.ForEach(item =>
                    {
                        SourceLangs.Add(item);
                        TargetLangs.Add(item);
                    });
                }
                // A remembered target language missing from the list falls back to "en".
                if (!SourceLangs.Any(o => o.Code == CurrentTargetLang))
                {
                    CurrentTargetLang = "en";
                }
                // Names are refreshed even when the request returned nothing, using whatever the
                // lists hold.
                CurrentSourceLangName = SourceLangs.FirstOrDefault(o => o.Code == CurrentSourceLang)?.Title ?? "";
                CurrentTargetLangName = TargetLangs.FirstOrDefault(o => o.Code == CurrentTargetLang)?.Title ?? "";

            }
            catch (Exception ex)
            {
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    log.Error("GetVideoTranslateLangs error", ex);
                }
            }
        }
        /// <summary>
        /// async void, so callers do not wait. Sound info loads before languages. If the languages
        /// then switch the target to "en", the CurrentTargetLang handler reloads voices for it.
        /// </summary>
        public async void RefreshAllInfo()
        {
            await RefreshSoundInfo();
            await RefreshTranslateLangs();
        }
        /// <summary>
        /// Types first, because RefreshVoicesItems reads SoundTypeItems.
        /// </summary>
        public async Task RefreshSoundInfo()
        {
            await RefreshSoundTypeInfo();
            await RefreshVoicesItems();
        }
        /// <summary>
        /// Expects the SubtitleStyle folder to exist beside the app. A missing folder or unreadable
        /// preset throws from here.
        /// </summary>
        public void LoadSubtitleStyle()
        {
            var dir = Path.Combine(App.RootDir, "SubtitleStyle");
            // Every JSON file in the SubtitleStyle folder is one preset, ordered by Order.
            // Thumbnails load at a height of 50.
            SubtitleStyles = Directory.EnumerateFiles(dir, "*.json", SearchOption.TopDirectoryOnly).Select(file => File.ReadAllText(file).JsonFromString<SubtitleStyle>()).OrderBy(o => o.Order).ToList();
            SubtitleStyles.ForEach(style => style.PicSource = ImageHelper.GetBitmapImageWithHeight(Path.Combine(dir, style.Thumbnail), 50));
        }

        public void StyleSet(SubtitleStyle subtitleStyle)
        {
            // Stops SegmentStylePropertyChanged from re-rendering and uploading once per property
            // while the preset is applied. One render and one upload follow below.
            canRefresh = false;
            // Stroke visibility is captured before the preset is applied, so StyleChanged can tell
            // whether it changed.
            bool showStroke = SegmentStyle.StrokeDataStyle.ShowStroke;
            // Every preset sets full opacity and a solid foreground before its background, shadow
            // and stroke parts are copied.
            SegmentStyle.TextOpacity = 1;
            SegmentStyle.Foreground = new SolidColorBrush(subtitleStyle.SolidColor);
            SegmentStyle.BackgroundDataStyle.SetPropertyValue(subtitleStyle.BackgroundStyle);
            SegmentStyle.ShadowDataStyle.SetPropertyValue(subtitleStyle.ShadowStyle);
            SegmentStyle.StrokeDataStyle.SetPropertyValue(subtitleStyle.StrokeStyle);
            SegmentStyle.SecondStrokeDataStyle.SetPropertyValue(subtitleStyle.SecondStrokeStyle);
            canRefresh = true;
            // Size checks run only when stroke visibility is unchanged. Otherwise everything is
            // recalculated.
            StyleChanged(showStroke == SegmentStyle.StrokeDataStyle.ShowStroke);
            UpdateSubtitleStyleToServer();
        }
        /// <summary>
        /// With false, only the control is shown without its border, as after the failure
        /// animation.
        /// </summary>
        public void RefreshPartialAudioConvertVidib(bool setConvertBorder = true)
        {
            try
            {
                ShowPartialAudioConvert = true;
                if (setConvertBorder)
                {
                    ShowPartialAudioConvertBorder = true;
                }
            }
            catch (Exception)
            {
                ShowPartialAudioConvert = false;
            }
        }
        /// <summary>
        /// Shows the control only while the border is already set.
        /// </summary>
        public void RefreshPartialAudioConvertVidib2()
        {
            try
            {
                if (ShowPartialAudioConvertBorder)
                {
                    ShowPartialAudioConvert = true;
                }
            }
            catch (Exception)
            {
                ShowPartialAudioConvert = false;
            }
        }
        /// <summary>
        /// Charges against the record's own duration and speaker flag, not the loaded task. Success
        /// only means the server returned a retry id. Nothing is loaded here, and an exception
        /// yields TaskState.Exception.
        /// </summary>
        public async override Task<TaskState> RetryTranslate(TranslateRecord record)
        {
            try
            {
                var canConvert = await EquityLimit(0, record.Duration, record.speaker_identification);
                if (!canConvert)
                {
                    return TaskState.Fail;
                }
                var retryTaskid = await VideoTranslateServer.CreateTranslateRetryTask(record.TaskId, ApiToen);

                if (!string.IsNullOrEmpty(retryTaskid))
                {
                    return TaskState.Success;
                }
                return TaskState.Fail;
            }
            catch (Exception ex)
            {
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
                log.Error("RetryTranslateCommandImpl error", ex);
                return TaskState.Exception;
            }
        }
        /// <summary>
        /// Copies each speaker's current voice and title onto its preview lines. A line changes
        /// only where a value differs, and each voice lookup runs as its own async lambda.
        /// </summary>
        public void RefreshSubtitleSpeakerVoice()
        {
            PreviewSubtitleList.ForEach(async o =>
            {
                var speakerInfo = SpeakerInfos.FirstOrDefault(s => s.speaker == o.Speaker);
                if (speakerInfo != null)
                {
                    if (speakerInfo.voice != o.Voice)
                    {
                        o.Voice = speakerInfo.voice;
                        o.VoicesItem = await GetVoicesItem(speakerInfo.voice);
                    }
                    if (speakerInfo.Title != o.SpeakerTitle)
                    {
                        o.SpeakerTitle = speakerInfo.Title;
                    }
                }
            });
        }
        /// <summary>
        /// Clears the edit preview only when a source was loaded, then resets everything, voice
        /// choices included.
        /// </summary>
        public override void RecordEnter()
        {
            if (HasSource)
            {
                EditeOperate.Instance.PreviewEmpty();
            }
            SetDefault();
            HasSource = false;
        }
        public override void NewProject()
        {
            base.NewProject();
            HasSource = false;
            HasSpeakerSelected = false;
            SetDefault();
        }
        /// <summary>
        /// Sends one voice for the whole task. It returns early without a task or a voice, and in
        /// speaker mode, where voices travel with the subtitle update.
        /// </summary>
        public void UpdateVoiceToServer()
        {
            try
            {
                if (string.IsNullOrEmpty(TaskId) || CurrentVoicesItem == null || HasSpeaker)
                {
                    return;
                }

                var param = new
                {
                    TaskId = TaskId,
                    type = 1,
                    Voice = CurrentVoicesItem.voice,
                    volume = Volume
                };
                VideoTranslateServer.UpdateVoiceToServer(TaskId, param, ApiToen);
            }
            catch (Exception ex)
            {
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    log.Error("UpdateVoiceToServer error", ex);
                }
            }
        }
        /// <summary>
        /// Type 0 sends origin lines and type 1 target lines. In speaker mode type 1 uses
        /// ToSubtitleDataPara plus the speaker list. Times are cast to int, so 1234.7 becomes 1234.
        /// </summary>
        public void UpdateSubtitleToServer(int type)//type:0原字幕，1预览字幕
        {
            try
            {
                if (string.IsNullOrEmpty(TaskId))
                {
                    return;
                }
                object param;
                if (HasSpeaker && type == 1)
                {
                    var dataList = VideoTranslateHelper.ToSubtitleDataPara(PreviewSubtitleList);
                    var speakerParams = SpeakerInfos.Select(item => new
                    {
                        speaker = item.speaker,
                        voice = item.voice,
                        title = item.Title,
                        volume = item.Volume,
                        language_local_code = item.language_local_code
                    }).ToList();
                    param = new
                    {
                        SpeakerList = speakerParams,
                        SubtitleList = dataList,
                        type
                    };
                }
                else
                {
                    var subtitleInfos = type == 0 ? SubtitleList : PreviewSubtitleList;
                    // uuid lets the server match each line; begin and end are the line's times
                    // without their fraction.
                    var dataList = subtitleInfos.Select(item => new
                    {
                        begin_time = (int)item.BeginTime,
                        end_time = (int)item.EndTime,
                        text = item.Text,
                        speaker = item.Speaker,
                        uuid = item.Uuid
                    }).ToList();
                    param = new
                    {
                        SubtitleList = dataList,
                        type
                    };
                }
                VideoTranslateServer.UpdateSubtitlesToServer(TaskId, param, ApiToen);
            }
            catch (Exception ex)
            {
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    log.Error("UpdateSubtitleToServer error", ex);
                }
            }
        }
        /// <summary>
        /// ScreenHeight is sent with the style. It is the same height that turned the loaded
        /// percentage into pixels.
        /// </summary>
        public void UpdateSubtitleStyleToServer()
        {
            try
            {
                if (string.IsNullOrEmpty(TaskId))
                {
                    return;
                }
                var param = new
                {
                    TaskId = TaskId,
                    style = VideoTranslateHelper.ToSubtitleStylePara(SegmentStyle, ScreenHeight)
                };
                VideoTranslateServer.UpdateSubtitleStyleToServer(TaskId, param, ApiToen);
            }
            catch (Exception ex)
            {
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    log.Error("UpdateSubtitleStyleToServer error", ex);
                }
            }
        }
        /// <summary>
        /// async void, so callers do not wait. On success the cached lists of the current language
        /// are dropped and the visible list and selection are reloaded.
        /// </summary>
        public async void UpdateVoicefavoritesToServer(VoicesItem voicesItem)
        {
            try
            {
                var isSuccess = await VideoTranslateServer.UpdateVoicefavoritesToServer(voicesItem.id, Passport.Instance.ApiToken);
                if (isSuccess)
                {
                    // Keys are the sound type plus language code, so this drops every cached list
                    // whose key contains the current code.
                    var keys = VoicesTypeDic.Keys.ToList();
                    keys.ForEach(o =>
                    {
                        if (o.Contains(CurrentTargetLang))
                        {
                            VoicesTypeDic.Remove(o);
                        }
                    });
                    // In speaker or subtitle mode the popup's list and its selection are reloaded.
                    // Otherwise the main list is.
                    if (HasSpeaker || HasSubtitle)
                    {
                        await RefreshVoicesItems(SpeakerVoiceVM.PopupSoundTypeIndex);
                        if (SpeakerVoiceVM.PopupVoicesItem != null)
                        {
                            SpeakerVoiceVM.PopupVoicesItem = await GetVoicesItem(SpeakerVoiceVM.PopupVoicesItem.voice);
                        }
                    }
                    else
                    {
                        await RefreshVoicesItems();
                        if (CurrentVoicesItem != null)
                        {
                            CurrentVoicesItem = await GetVoicesItem(CurrentVoicesItem.voice);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
            }
        }
        public void UpdateTranslateAudioTypeToServer()
        {
            try
            {
                if (string.IsNullOrEmpty(TaskId))
                {
                    return;
                }
                var param = new
                {
                    audio_type = IsPlayTranslateAudio ? 0 : 1
                };
                VideoTranslateServer.UpdateTranslateAudioTypeToServer(TaskId, param, ApiToen);
            }
            catch (Exception ex)
            {
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    log.Error("UpdateTranslateAudioTypeToServer error", ex);
                }
            }
        }

        /// <summary>
        /// Points gate. Type 0 is full translate, 2 is single-line translate and 3 is audio merge.
        /// Type 1 and unknown types return true. Returns false when the user is not logged in after
        /// the login prompt.
        /// </summary>
        public async Task<bool> EquityLimit(int type, double seconds, int speakerIdentification)
        {
            // A user who is not logged in gets the login window. The check below then decides
            // whether to go on.
            if (!VipInfo.IsLogin)
            {
                Passport.Instance.ShowLoginWindow();
            }
            if (VipInfo.IsLogin)
            {
                await VipInfo.RefreshActiveInfo();
            }
            else
            {
                return false;
            }
            // Points are permanent plus bonus, and 0 when no account or points info is present.
            int reccloudPoints = (VipInfo.RecCloudAccountInfo != null && VipInfo.RecCloudAccountInfo.Points != null) ? VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus : 0;
            // Awaited so EquityData is current before any price is read.
            await TranslateEquity.RefreshEquity(TaskId ?? "", speakerIdentification);
            if (type == 0)//转换限制
            {
                ConvertCutDuration = 0;
                // Trial mode lets a source through when it fits in limit_duration.
                if (TranslateEquity.ShowTranslateTip && TranslateEquity.EquityData.translation_equity.limit_duration >= seconds)//试用模式
                {
                    return true;
                }
                var price = TranslateEquity.EquityData.translation_equity.price;
                double trialTime = TranslateEquity.EquityData.translation_equity.limit_duration;
                // price is points per minute. For example, 100 points at price 10 allows 10
                // minutes, which is 600 s.
                var maxSeconds = (reccloudPoints / price) * 60;
                if (maxSeconds >= seconds)
                {
                    return true;
                }
                var convertTip = "";
                int closeType = 0;
                var cancelBtnName = "";
                // When a trial exists, the cancel button becomes a trial button, and pressing it
                // continues with the trial below.
                if (TranslateEquity.ShowTranslateTip)
                {
                    convertTip = string.Format(LangEx.Get("PointsLack3Tip"), trialTime / 60);
                    // Cost is rounded up to whole minutes. For example, 130 s at price 10 costs 3
                    // × 10 = 30 points.
                    convertTip += "\n\n" + string.Format(LangEx.Get("EstimatedDeduction"), Math.Ceiling(seconds / 60) * price);
                    convertTip += "\n" + string.Format(LangEx.Get("Remaining2Points"), reccloudPoints) + "\n";
                    cancelBtnName = string.Format(LangEx.Get("TrialTimeTip"), trialTime / 60);
                }
                else
                {
                    convertTip = LangEx.Get("PointsLack2Tip");
                    convertTip += "\n\n" + string.Format(LangEx.Get("EstimatedDeduction"), Math.Ceiling(seconds / 60) * price);
                    convertTip += "\n" + string.Format(LangEx.Get("Remaining2Points"), reccloudPoints) + "\n";
                    cancelBtnName = LangEx.Get("Cancel");
                }
                // The buy button runs DoPurchase, and the other button only records its choice.
                // closeType is read once the dialog has returned.
                MessageDialogHelper.ShowCancel("", convertTip, LangEx.Get("Buy"), cancelBtnName, () =>
                {
                    closeType = 1;
                    return VipInfo.DoPurchase("AI");
                }, () =>
                {
                    closeType = 2;
                    return true;
                });
                // closeType is read after ShowCancel returns, so the dialog is modal. Declining in
                // trial mode still converts, cut to trialTime seconds.
                switch (closeType)
                {
                    case 1:
                        await VipInfo.RefreshActiveInfo();
                        break;
                    case 2:
                        if (TranslateEquity.ShowTranslateTip)
                        {
                            ConvertCutDuration = trialTime;
                            return true;
                        }
                        ConvertCutDuration = 0;
                        return false;
                }
                // Reached after buying, when the user must start again with the refreshed balance,
                // and when the dialog closed without either button.
                return false;
            }
            else if (type == 1)//音色限制
            {

            }
            else if (type == 2)//单路字幕翻译
            {
                // Single-line translate only reads CanSingleTranslate and shows no prompt.
                return TranslateEquity.CanSingleTranslate;
            }
            else if (type == 3)//音频合成限制
            {
                // For example, limit 3 and used 3 leave 0 free merges.
                var remaining = TranslateEquity.EquityData.merge_audio_equity.limit - TranslateEquity.EquityData.merge_audio_equity.used;
                var price = TranslateEquity.EquityData.merge_audio_equity.price;
                var maxSeconds = (reccloudPoints / price) * 60;
                int closeType = 0;
                string convertTip = "";
                if (!HasSpeaker)
                {
                    // Without speakers, a remaining free merge quota skips the prompt.
                    if (remaining > 0)
                    {
                        return true;
                    }
                    if (maxSeconds >= seconds)
                    {
                        return true;
                    }
                    convertTip = LangEx.Get("PointsLack2Tip");
                    convertTip += "\n" + string.Format(LangEx.Get("DeductPoint"), TranslateEquity.TotalPartialAudioPrice) + "\n";
                    MessageDialogHelper.ShowCancel("", convertTip, LangEx.Get("UpgradeVip"), LangEx.Get("Cancel"), () =>
                    {
                        closeType = 1;
                        return VipInfo.DoPurchase("AI");
                    }, () =>
                    {
                        closeType = 2;
                        return true;
                    });
                    if (closeType == 1)
                    {
                        await VipInfo.RefreshActiveInfo();
                    }
                    // After the prompt this path always returns false, whether or not the user
                    // bought.
                    return false;
                }
                else
                {
                    // In speaker mode a merge always asks for confirmation. Without enough points
                    // it switches to the upgrade prompt and returns false.
                    var canConvert = true;
                    // The confirmation names the price. The lines below add the deduction, or
                    // replace the text when points are short.
                    convertTip = string.Format(LangEx.Get("RefreshVoiceTip"), price);
                    if (remaining > 0)
                    {
                        convertTip += "\n" + string.Format(LangEx.Get("DeductPoint"), TranslateEquity.TotalPartialAudioPrice) + $"（{LangEx.Get("FirstFree")}）";
                    }
                    else
                    {
                        if (maxSeconds >= seconds)
                        {
                            convertTip += "\n" + string.Format(LangEx.Get("DeductPoint"), TranslateEquity.TotalPartialAudioPrice);
                        }
                        else
                        {
                            convertTip = LangEx.Get("PointsLack2Tip");
                            convertTip += "\n" + string.Format(LangEx.Get("DeductPoint"), TranslateEquity.TotalPartialAudioPrice) + "\n";
                            canConvert = false;
                        }
                    }
                    if (canConvert)
                    {
                        MessageDialogHelper.ShowCancel("", convertTip, LangEx.Get("OK"), LangEx.Get("Cancel"), () =>
                        {
                            closeType = 1;
                            return true;
                        }, () =>
                        {
                            closeType = 2;
                            return true;
                        });
                        if (closeType == 1) return true;
                        return false;
                    }
                    else
                    {
                        MessageDialogHelper.ShowCancel("", convertTip, LangEx.Get("UpgradeVip"), LangEx.Get("Cancel"), () =>
                        {
                            closeType = 1;
                            return VipInfo.DoPurchase("AI");
                        }, () =>
                        {
                            closeType = 2;
                            return true;
                        });
                        if (closeType == 1)
                        {
                            await VipInfo.RefreshActiveInfo();
                        }
                        return false;
                    }
                }
            }
            // Type 1 and unknown types fall through to true.
            return true;
        }

        protected override async Task<bool> ExportCommandImpl()
        {
            // Playback is paused before the options dialog.
            if (PlayerVM?.PlayerServer?.Playing ?? false)
            {
                PlayerVM?.Pause();
            }
            // LoadVideoTranslateData puts origin at index 0 and target at index 1.
            var origin = TranslateInfos[0];
            var target = TranslateInfos[1];
            bool showAudioExport = true;
            // 1 tells the options dialog the source is audio.
            int audioSoureType = (SourceItem is AudioItem) ? 1 : 0;
            // Returns null when the options dialog closes without exporting.
            var exportPara = AITranslateExportHelper.Show(origin, target, showAudioExport, audioSoureType);
            if (exportPara == null)
            {
                return false;
            }
            // Saved before the base export, which runs before any preview changes.
            var frontProress = Progress;
            if (!await base.ExportCommandImpl())
            {
                return false;
            }
            IsUpload = false;
            String ExportType = exportPara.FileFormat;
            // The name is the task title, a dash and a yyyyMMdd-HHmmss stamp, with the chosen
            // format as the extension.
            String outPath = Path.Combine(OutputDir, VideoTranslateData?.title + "-" + DateTime.Now.ToString("yyyyMMdd-HHmmss") + "." + ExportType);
            if (String.IsNullOrEmpty(outPath)) return false;
            try
            {
                int frontPreviewSutitleType;
                List<AudioItem> audioItems;
                switch (ExportType)
                {
                    case "mp4":
                        // The subtitle type is switched only for this export and is restored after
                        // it.
                        frontPreviewSutitleType = PreviewSutitleType;
                        // Stays null when the video's own audio is kept.
                        audioItems = null;
                        if (!exportPara.IsWithSubtitle)
                        {
                            PreviewSutitleType = 0;
                        }
                        else
                        {
                            PreviewSutitleType = exportPara.VideoSubtitleType;
                        }
                        SetPreviewAss();
                        // MergeAudioType 0 uses the dubbed voice plus the background track, with
                        // the video muted. Otherwise the source audio is used.
                        if (exportPara.MergeAudioType == 0)
                        {
                            BgmAudioItem.Splitindex = 1;
                            audioItems = new List<AudioItem>() { CurrentPartialAudioItem, BgmAudioItem };
                        }
                        else
                        {
                            // For an audio source with source audio chosen, that source is the
                            // only audio item.
                            if (SourceItem is AudioItem)
                            {
                                audioItems = new List<AudioItem>();
                                audioItems.Add(SourceItem as AudioItem);
                            }
                        }
                        if (SourceItem is VideoItem)
                        {
                            // A JSON round trip copies the item, so muting it does not mute
                            // SourceItem.
                            var firstItem = SourceItem.JsonToString().JsonFromString<VideoItem>();
                            if (exportPara.MergeAudioType == 0)
                            {
                                firstItem.IsMuted = true;
                            }
                            // Subtitles come from FinalPreviewSubtitleList for the type set just
                            // above.
                            Export(new List<VideoItem>() { firstItem }, SourceSize, outPath, Localization.Localization.Get("AITranslation"), VideoTranslateHelper.toSubtitleInfos(FinalPreviewSubtitleList), audioItems);
                        }
                        else
                        {
                            // An audio source uses the still image as its video track.
                            Export(new List<VideoTrackBaseItem>() { ImageItem }, SourceSize, outPath, Localization.Localization.Get("AITranslation"), VideoTranslateHelper.toSubtitleInfos(FinalPreviewSubtitleList), audioItems);
                        }
                        PreviewSutitleType = frontPreviewSutitleType;
                        SetPreviewAss();
                        break;
                    case "srt":
                    case "txt":
                        // Text exports choose the subtitle set through PreviewSutitleType and
                        // leave it changed afterwards.
                        PreviewSutitleType = exportPara.SubtitleType;
                        ExportText(VideoTranslateHelper.toSubtitleInfos(FinalPreviewSubtitleList), outPath, Localization.Localization.Get("Aisubtitles"));
                        break;
                    case "mp3":
                        BgmAudioItem.Splitindex = 1;
                        // mp3 mixes the dubbed voice with the background track.
                        ExportAudio(new List<AudioItem> { CurrentPartialAudioItem, BgmAudioItem }, outPath, Localization.Localization.Get("AITranslation"));
                        break;
                }
            }
            catch (Exception ex)
            {
                // Export errors are only logged. The preview is still rebuilt below.
                log.Error("Export:", ex);
            }
            // Rebuilds the preview and returns to the position saved before export.
            SetPreview(false, frontProress);
            SeekTo(frontProress);
            return true;
        }

        /// <summary>
        /// Requests the full dubbed audio from the server and exports it over the muted video.
        /// Progress stages: 0 to 20 for server merge, 20 to 40 for download, and 40 to 100 for
        /// encoding. The dialog's close callback handles cancellation, and the upload or result
        /// dialogs follow.
        /// </summary>
        public void Export(TrackItem trackItem, Size outSize, string outPath, string tipTitle, List<SubtitleInfo> subtitleInfos = null)
        {
            try
            {
                // isContinue turns false when the worker fails, and isSuccess holds the result of
                // EditeOperate.Export. Both are written by the worker and read after
                // dialog.ShowDialog returns.
                bool isContinue = true;
                IsExporting = true;
                OutPath = outPath;
                // The watermark is prepared for the output size before encoding.
                VideoOperateViewModel.RefreshWatermarkImage(outSize);

                // Any earlier export is cancelled so only one writes progress.
                if (exportTokenSource != null)
                {
                    exportTokenSource.Cancel();
                    exportTokenSource.Dispose();
                    exportTokenSource = null;
                }
                exportTokenSource = new CancellationTokenSource();
                CancellationToken token = exportTokenSource.Token;

                EditeOperate.Instance.FileProgress.Progress = 0;
                bool isSuccess = false;

                var dialog = new ProgressDialog();
                dialog.SetBinding(ProgressDialog.ProgressProperty, new Binding("Progress") { Source = EditeOperate.Instance.FileProgress });
                // The worker requests the full dubbed audio, downloads it and encodes, while the
                // dialog below shows progress.
                Task.Factory.StartNew(async () =>
                {
                    try
                    {
                        var resultData = await VideoTranslateServer.StartToCreateFullAudio(TaskId, ApiToen, p => EditeOperate.Instance.FileProgress.Progress = (int)(0.2 * p), token);
                        string audioPath = "";
                        if (resultData != null)
                        {
                            // For example, p = 50 during the download shows 30.
                            audioPath = await DownloadAudio(resultData.result, p =>
                            {
                                Application.Current.Dispatcher.Invoke(() => EditeOperate.Instance.FileProgress.Progress = (int)(20 + 0.2 * p));
                            }, token);
                        }
                        if (audioPath != "")
                        {
                            var descriptionVideo = new DescriptionVideo(audioPath);
                            var fullAudioItem = new AudioItem(descriptionVideo);
                            List<VideoItem> videoItems = null;
                            List<AudioItem> audioItems = null;
                            // Durations are in ms here. Audio longer than the source is trimmed to
                            // the source length.
                            long audioDuration = fullAudioItem.InnerClipTime.Clip_duration / 1000;
                            long sourceDuration = trackItem.InnerClipTime.Clip_duration / 1000;
                            if (audioDuration > sourceDuration)
                            {
                                fullAudioItem.SetClipTime(0, sourceDuration);
                            }
                            // The video is a JSON copy, so muting it leaves SourceItem's audio
                            // intact.
                            if (trackItem is VideoItem)
                            {
                                var videoItem = trackItem.JsonToString().JsonFromString<VideoItem>();
                                videoItem.IsMuted = true;
                                // After a trial-cut translation the video is cut to the length of
                                // the dubbed audio.
                                if (ConvertCutDuration > 0)
                                {
                                    videoItem.SetClipTime(0, fullAudioItem.InnerClipTime.Clip_duration / 1000);
                                }
                                videoItems = new List<VideoItem>() { videoItem };
                                audioItems = new List<AudioItem>() { fullAudioItem };
                            }
                            else
                            {
                                audioItems = new List<AudioItem>() { fullAudioItem };
                                if (ConvertCutDuration == 0)
                                {
                                    // For an audio source, the part after the dubbed audio is
                                    // added as a muted piece of the original so the output keeps
                                    // the full length.
                                    long restDuration = sourceDuration - audioDuration;
                                    if (restDuration > 0)
                                    {
                                        var restAudioItem = trackItem.JsonToString().JsonFromString<AudioItem>();
                                        restAudioItem.IsMuted = true;
                                        restAudioItem.SetClipTime(audioDuration, restDuration);
                                        audioItems.Add(restAudioItem);
                                    }
                                }
                            }
                            EditeOperate.Instance.ExportProgressChanged = p => EditeOperate.Instance.FileProgress.Progress = (int)(40 + 0.6 * p);
                            // Subtitles are passed only while ShowSubtitle is true. With no video
                            // items, the still image is the video track.
                            isSuccess = await EditeOperate.Instance.Export(videoItems != null ? videoItems.Cast<VideoTrackBaseItem>().ToList() : new List<VideoTrackBaseItem>() { ImageItem }, audioItems, outSize, outPath, ShowSubtitle ? subtitleInfos : null, token);
                            if (dialog.DialogResult != DialogResult.Cancel)
                            {
                                Application.Current.Dispatcher.Invoke(() => dialog.CloseDialog());
                            }
                            // The point balance is refreshed after the export.
                            ViewModelLocator.Instance.Main.AccountInfoVM.RefreshPoint();
                        }
                    }
                    catch (Exception ex)
                    {
                        // The failure path marks isContinue false, closes the dialog and clears
                        // the export state before any message appears.
                        isContinue = false;
                        Application.Current.Dispatcher.Invoke(() => dialog.Close());
                        IsExporting = false;
                        OutPath = "";
                        IsUpload = false;
                        if (ex is TaskCanceledException || ex is OperationCanceledException)
                        {
                            return;
                        }
                        log.Error("An error occurred in videoTranslate Export:", ex);
                        string message = LangEx.Get("Failed");
                        WebServerException webServerException = ex as WebServerException;
                        if (webServerException != null)
                        {
                            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                            switch (webServerException.ErrorCode)
                            {
                                case "400":
                                case "500":
                                case "502":
                                case "503":
                                case "504":
                                case "-1":
                                    message = LangEx.Get("ConvertFail5");
                                    break;
                            }
                        }
                        Application.Current.Dispatcher.Invoke(() => ConvertFailDialog.ShowDialog(message, "", LangEx.Get("OK"), false));
                    }
                });
                dialog.Text = LangEx.Get("FileExported");
                // A close request asks for confirmation through ShowPorgress, and its OK cancels
                // the export token. The dialog closes only once cancellation was requested, and
                // the partial output file is then removed.
                dialog.ShowDialog(() =>
                {
                    MessageDialogHelper.ShowPorgress(() =>
                    {
                        exportTokenSource.Cancel();
                        return true;
                    }, tipTitle, false);
                    // On cancellation the partial output file is deleted. Delete errors are
                    // ignored.
                    if (token.IsCancellationRequested)
                    {
                        if (File.Exists(outPath))
                        {
                            try
                            {
                                File.Delete(outPath);
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }
                    return token.IsCancellationRequested;
                }, false);
                // A failed worker has already shown its own message, so nothing more happens here.
                if (!isContinue)
                {
                    return;
                }
                if (IsUpload & isSuccess)
                {
                    UploadProgress = new OperateProgress();
                    // The first callback uploads the exported file in the background and closes
                    // the dialog when the upload ends. The second decides whether a close request
                    // is allowed.
                    MessageDialogHelper.ShowExportProcess((o) =>
                    {
                        Task.Factory.StartNew(async () =>
                        {
                            WpsBehaviorHelper.VideotoolsPageButton("show", "loading");
                            Title = tipTitle+".mp4";
                            await InitUploadFile(outPath);
                            if (token.IsCancellationRequested)
                            {
                                CancelUploadWithRemove();
                                UploadCancelTips(isCancel);
                            }
                            Application.Current.Dispatcher.Invoke(() => o.CloseDialog());
                        });
                        
                    }, (o) =>
                    {
                        // While the upload is unfinished and has no success status, closing asks
                        // for confirmation. Otherwise the local output file is deleted.
                        if (o.Progress != 100 && StatueCode != ResultStatue.NoError)
                        {
                            WpsBehaviorHelper.VideotoolsPageButton("click", "loading", "cancel");
                            bool cancel = false;
                            MessageDialogHelper.ShowCancel(() => cancel = true, tipTitle);
                            return cancel;
                        }
                        else
                        {
                            if (File.Exists(outPath))
                            {
                                try
                                {
                                    File.Delete(outPath);
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                        return true;
                    }, LangEx.Get("CloudExport")??"", UploadProgress);
                }
                // A cancelled export shows no result dialog.
                if (!token.IsCancellationRequested)
                {
                    if (IsUpload)
                    {
                        // NoError and LastProcess both count as a successful upload and offer the
                        // online result.
                        if (StatueCode == ResultStatue.NoError || StatueCode == ResultStatue.LastProcess)
                        {
                            MessageDialogHelper.ShowExportSuccess(tipTitle??"", () =>
                            {
                                CommUtilities.Native.Utils.OpenFile(CommProductInfo.GetUrlWithLoginInfo(VideoUrl, VipInfo.Uid, VipInfo.ApiToken));
                                return true;
                            }, "");
                        }
                        else
                        {
                            MessageDialogHelper.ShowExportFail(tipTitle??"", FailText);
                        }
                    }
                    else
                    {
                        // A local export either offers to open its folder or shows a failure.
                        if (isSuccess)
                        {
                            WpsBehaviorHelper.VideotoolsPageButton("show", "done");
                            var dialogResult = SuccessfulDialog.ShowDialog(LangEx.Get("ExportSuccessfully"), LangEx.Get("ClickFileTip"), LangEx.Get("Cancel"), LangEx.Get("CheckFile"));
                            if (dialogResult == DialogResult.Yes)
                            {
                                FileDirectoryHelper.OpenDirectory(null, outPath);
                            }
                        }
                        else
                        {
                            WpsBehaviorHelper.VideotoolsPageButton("show", "fail");
                            MessageDialogHelper.ShowExportFail(tipTitle + "'", LangEx.Get("FailedRenew"));
                        }
                    }
                }
                // Clears the export state after every path that did not return early.
                IsExporting = false;
                OutPath = "";
                IsUpload = false;
            }
            catch (Exception ex)
            {
                dialog?.Close();
                IsExporting = false;
                OutPath = "";
                IsUpload = false;
                if (ex is TaskCanceledException || ex is OperationCanceledException)
                {
                    return;
                }
                log.Error("An error occurred in videoTranslate Export:", ex);
                string message = LangEx.Get("Failed");
                ConvertFailDialog.ShowDialog(message, "", LangEx.Get("OK"), false);
            }
        }
        /// <summary>
        /// Dubbed audio needs both the voice and background items. Otherwise the original source is
        /// previewed.
        /// </summary>
        public void SetPreview(bool playing, double progress)
        {
            // Any voice sample stops before the preview is rebuilt.
            Stop();
            AudioItem currentPartialAudioItem = null;
            AudioItem bgmAudioItem = null;
            // When the original audio is chosen, both dubbed tracks stay null, so the source
            // branch below runs.
            if (IsPlayTranslateAudio)
            {
                currentPartialAudioItem = CurrentPartialAudioItem;
                bgmAudioItem = BgmAudioItem;
            }
            else
            {
                currentPartialAudioItem = null;
                bgmAudioItem = null;
            }
            if (currentPartialAudioItem == null || bgmAudioItem == null)
            {
                // A video, or an audio source without subtitles, is previewed as it is. An audio
                // source with subtitles is shown as ImageItem plus its audio through EditeOperate.
                if (SourceItem is VideoItem || !HasSubtitle)
                {
                    PlayerService.Preview(SourceItem, playing, progress);
                }
                else
                {
                    EditeOperate.Instance.Preview(
                        new List<VideoTrackBaseItem>() { ImageItem },
                        new List<AudioItem>() { SourceItem as AudioItem },
                        SourceSize, playing, progress);
                }
            }
            else
            {
                // The background track is marked with Splitindex 1 before it is mixed with the
                // voice.
                bgmAudioItem.Splitindex = 1;
                if (SourceItem is VideoItem)
                {
                    List<VideoTrackBaseItem> items = new List<VideoTrackBaseItem>();
                    // Clip durations are in microseconds, so dividing by 1000 gives ms, the unit
                    // SetClipTime takes here.
                    var currentPartial = currentPartialAudioItem.InnerClipTime.Clip_duration / 1000;
                    var bgmDuration = bgmAudioItem.InnerClipTime.Clip_duration / 1000;
                    var sourceDuration = SourceItem.InnerClipTime.Clip_duration / 1000;
                    // Clamps dubbed and background tracks to the video length. Durations are in
                    // ms.
                    if (currentPartial > sourceDuration)
                    {
                        currentPartialAudioItem.SetClipTime(0, sourceDuration);
                    }
                    if (bgmDuration > sourceDuration)
                    {
                        bgmAudioItem.SetClipTime(0, sourceDuration);
                    }

                    // A JSON copy of the video is muted so only the dubbed tracks are heard and
                    // SourceItem is left as it is.
                    var firstItem = SourceItem.JsonToString().JsonFromString<VideoItem>();
                    firstItem.IsMuted = true;
                    items.Add(firstItem);
                    EditeOperate.Instance.Preview(items,
                        new List<AudioItem>() { currentPartialAudioItem, bgmAudioItem },
                        SourceSize, playing, progress);
                }
                else
                {
                    // An audio source with dubbed audio is shown over the still image.
                    EditeOperate.Instance.Preview(new List<VideoTrackBaseItem>() { ImageItem },
                        new List<AudioItem>() { currentPartialAudioItem, bgmAudioItem },
                        SourceSize, playing, progress);
                }
            }
            // An audio source with a start position is sought again 700 ms later, 0.1 s further
            // on, because the player needs a second trigger after the first seek.
            if (SourceItem is AudioItem && progress != 0)
            {
                //设置进度后的连续调用（创建sdl两次要求触发，这里加个延迟再触发一次）
                var seekProgress = progress;
                Task.Run(() =>
                {
                    System.Threading.Thread.Sleep(700);
                    Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        SeekTo(seekProgress + 0.1);
                    }));
                });
            }
        }

        /// <summary>
        /// Keeps the current play state and position while swapping the tracks.
        /// </summary>
        public void SetPreview()
        {
            var playing = PlayerVM?.PlayerServer?.Playing ?? false;
            SetPreview(playing, Progress);
        }

        /// <summary>
        /// Clears the overlay when subtitles are hidden. Otherwise it hands the style and
        /// FinalPreviewSubtitleList to AssCommon. calculateSize false reuses the measured sizes.
        /// </summary>
        public void SetPreviewAss(bool calculateSize = true)
        {
            if (!ShowSubtitle)
            {
                AssCommon.SetEmptyAss();
                return;
            }
            AssCommon.segmentStyle = null;
            AssCommon.segmentStyle = SegmentStyle;
            AssCommon.SetPreviewAss(VideoTranslateHelper.toSubtitleInfos(FinalPreviewSubtitleList), SourceSize, IsSingleBackgroud, calculateSize);
        }
        /// <summary>
        /// Runs the same steps as SetPreviewAss.
        /// </summary>
        public void SetCacheAss(bool calculateSize = true)
        {
            if (!ShowSubtitle)
            {
                AssCommon.SetEmptyAss();
                return;
            }
            AssCommon.segmentStyle = null;
            AssCommon.segmentStyle = SegmentStyle;
            AssCommon.SetPreviewAss(VideoTranslateHelper.toSubtitleInfos(FinalPreviewSubtitleList), SourceSize, IsSingleBackgroud, calculateSize);
        }
        /// <summary>
        /// Redraws one line. GetPreviewInfo picks the text for the current type, and a null result
        /// leaves the overlay unchanged.
        /// </summary>
        public void SetCacheAss(SubtitleInfo sourceSubtitleInfo)
        {
            if (!ShowSubtitle)
            {
                AssCommon.SetEmptyAss();
                return;
            }
            var si = VideoTranslateHelper.GetPreviewInfo(sourceSubtitleInfo, PreviewSutitleType);
            if (si == null)
            {
                return;
            }
            AssCommon.segmentStyle = null;
            AssCommon.segmentStyle = SegmentStyle;
            AssCommon.SetCacheAss(si, SourceSize, IsSingleBackgroud);
        }

        /// <summary>
        /// Saves the Front* choices to settings, then clears the task while keeping the current
        /// voice choices.
        /// </summary>
        public override void SwitchCancel()
        {
            base.SwitchCancel();
            AppSettings.TranslateVoiceName = FrontVoiceName;
            AppSettings.TranslateTargetLang = FrontTargetLang;
            SetDefault(false);
        }
        /// <summary>
        /// Refreshes equity, clears the speaker checkbox and resets to the remembered choices on
        /// entering the screen.
        /// </summary>
        public override void EnterIntoFunction()
        {
            base.EnterIntoFunction();
            TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
            HasSpeakerSelected = false;
            EditeOperate.Instance.UseBigAudioSize = true;
            SetDefault();
            // Languages and voices are fetched again only when a language list is empty.
            if (TargetLangs.Count == 0 || SourceLangs.Count == 0)
            {
                RefreshAllInfo();
            }
        }
        /// <summary>
        /// Handles named actions from the view. "ScrollToItem" seeks the player, with null as 0.
        /// "SetPreviewAssAndUpdate" redraws and uploads both subtitle sides.
        /// </summary>
        public override void ExecuteFunction(string para, object obj = null)
        {
            switch (para)
            {
                case "ScrollToItem":
                    SeekTo(Convert.ToDouble(obj ?? 0));
                    break;
                case "SetPreviewAssAndUpdate":
                    SetPreviewAss();
                    UpdateSubtitleToServer(0);
                    UpdateSubtitleToServer(1);
                    break;
            }
        }
        #endregion
        #region 默认属性恢复
        /// <summary>
        /// Cancels running translate, merge and export work and clears the loaded task. With
        /// setVoiceDefalt true, it also restores the language, volume and voice choices remembered
        /// in the Front* values.
        /// </summary>
        public void SetDefault(bool setVoiceDefalt = true)
        {
            // Tokens are cancelled first, so running work stops before the state it writes is
            // cleared.
            if (translateTokenSource != null)
            {
                translateTokenSource.Cancel();
                translateTokenSource.Dispose();
                translateTokenSource = null;
            }
            if (partialAudioTokenSource != null)
            {
                partialAudioTokenSource.Cancel();
                partialAudioTokenSource.Dispose();
                partialAudioTokenSource = null;
            }
            if (exportTokenSource != null)
            {
                exportTokenSource.Cancel();
                exportTokenSource.Dispose();
                exportTokenSource = null;
            }
            if (TranslateEquity != null)
            {
                TranslateEquity.RetryConverting = false;
            }
            CurrentTranslate = new TranslateInfo();
            VideoTranslateData = null;
            // Cleared in place so SubtitleView and the bindings stay attached.
            SubtitleList.Clear();
            PreviewSubtitleList.Clear();
            SpeakerInfos.Clear();
            AssCommon.SetEmptyAss();
            TranslateInfos.Clear();
            RaisePropertyChanged("HasSubtitle");
            // The sorted view is refreshed because its source list was cleared.
            SubtitleView.Refresh();
            CurrentPartialAudioItem = null;
            HasSpeaker = false;
            // Forced back to true in case a load stopped before finishing.
            canOperate = true;
            ShowPartialAudioConvert = false;
            ShowPartialAudioConvertBorder = false;
            ConvertProgress.IsOperating = false;
            Stop();
            if (setVoiceDefalt)
            {
                CurrentTranslate = null;
                CurrentSourceLang = "";
                // When the value changes, this runs the CurrentTargetLang handler, which clears
                // CurrentVoicesItem and reloads voices asynchronously. The cached lookup below
                // selects a voice straight away when the list is cached.
                CurrentTargetLang = FrontTargetLang;
                Volume = 100;
                VoiceName = FrontVoiceName;
                CurrentVoicesItem = null;
                SelectedSoundTypeIndex = 0;
                // Uses only a cached list. Nothing is fetched when it is not cached yet.
                if (SoundTypeItems.Count > 0)
                {
                    string soundType = SoundTypeItems[SelectedSoundTypeIndex];
                    string soundTypeKey = soundType + CurrentTargetLang;
                    // Only the cached list is used here. Nothing is fetched when it is not cached
                    // yet.
                    if (VoicesTypeDic.ContainsKey(soundTypeKey))
                    {
                        VoicesItems.Clear();
                        VoicesTypeDic[soundTypeKey].ForEach(item =>
                        {
                            VoicesItems.Add(item);
                        });
                        VoicesItem voicesItem = VoicesItems.FirstOrDefault(o => o.voice == VoiceName);
                        if (voicesItem != null)
                        {
                            CurrentVoicesItem = voicesItem;
                        }
                        else
                        {
                            CurrentVoicesItem = VoicesItems.FirstOrDefault();
                        }
                    }
                }
            }
        }
        #endregion
        #region 音色试听相关代码
        /// <summary>
        /// One MediaPlayer is reused for voice samples. The MediaEnded handler is attached once and
        /// calls whichever endAction was set last.
        /// </summary>
        protected void Play(string url, Action endAction = null)
        {
            // The end action is stored before the handler can fire for this sample.
            playEndAction = endAction;
            if (mediaPlayer == null)
            {
                mediaPlayer = new MediaPlayer();

                mediaPlayer.MediaEnded += (s, e) =>
                {
                    playEndAction?.Invoke();
                };
            }
            // Stops the previous sample before opening the new URL on the same player.
            mediaPlayer.Stop();
            mediaPlayer.Open(new System.Uri(url));
            mediaPlayer.Play();
        }

        /// <summary>
        /// Stops only the voice sample, not the main player, and resets the last sample's play
        /// flag.
        /// </summary>
        public void Stop()
        {
            mediaPlayer?.Stop();
            if (listeningItem != null)
            {
                listeningItem.ItemAuditionIsPlay = false;
            }
        }
        #endregion
    }
}
