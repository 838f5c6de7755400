/*
 * Backs a WPF subtitle editor for one video: it imports the video, builds a subtitle list per
 * language through VideoTextHelper.AutoToText or from an SRT file, lets the user edit, add and
 * delete timed entries, styles them for an ASS preview, and exports them burned into an mp4 or as
 * text. Each language is a TranslateInfo with its own list, and the one in CurrentTranslate is
 * copied into SubtitleList, which the sorted SubtitleView and the preview render. Timing edits are
 * mirrored into every language by exact begin and end times, and most changes are saved at once
 * through SubtileHelper, keyed by the source path. A frame-based track model (TotalWidth,
 * ViewBoxWidth, PointPosition, HorizontalOffset) drives timeline zoom and the playhead.
 */
using Zenvitor.LightEditorPro.Extensions;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Services;
using Zenvitor.LightEditorPro.Views;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Extension;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.SubtitleEdit;
using GalaSoft.MvvmLight.Command;
using Microsoft.Win32;
using Newtonsoft.Json;
using RecCloud.CustomControl.Dialogs;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>
    /// All subtitle times in this class are milliseconds, while Progress and TotalDuration are
    /// seconds; code that mixes them multiplies or divides by 1000, as in SwitchLangShow and
    /// PlayCommandImpl.
    /// </summary>
    internal class VideoAISubtitleViewModel : VideoOperateViewModel
    {
        private readonly object syncObj = new object();
        public VideoAISubtitleView HostControl { get; set; }

        /// <summary>
        /// The history record of the loaded source; the Export branch of FuctionCommandImpl reads
        /// its DisplayName to build the default output name, so it must be set before exporting.
        /// </summary>
        public SubtitleRecord SubtitleRecord { get; set; }
        private VideoItem sourceItem;

        public VideoItem SourceItem {
            get => sourceItem;
            set => Set(() => SourceItem, ref sourceItem, value);
        }
        /// <summary>
        /// Holds copies of the references in CurrentTranslate.SubtitleList, not the same list, so
        /// adding or removing an entry has to touch both lists, as AddSubtitleCommandImpl and
        /// DeleteSubtitleCommandImpl do. SubtitleView is built over the instance created in the
        /// constructor, so the rest of the class changes this list in place with Clear and AddRange
        /// instead of assigning a new one.
        /// </summary>
        public List<SubtitleInfo> SubtitleList {
            get => subtitleList;
            set => Set(() => SubtitleList, ref subtitleList, value);
        }

        /// <summary>
        /// Set to false by StyleSet while it assigns several style values, so
        /// SegmentStylePropertyChanged skips the re-render and save that each single change would
        /// start.
        /// </summary>
        private bool canRefresh = true;
        /// <summary>
        /// Forces VideoToText to convert again even when the language already has subtitles;
        /// RetryConvertCommandImpl sets it and VideoToText clears it before converting.
        /// </summary>
        private bool isRetryConvert = false;
        /// <summary>
        /// Bounds in milliseconds for a subtitle inserted by AddSubtitleCommandImpl: a gap shorter
        /// than MinSubtitleTime is refused, and a longer gap is filled only up to MaxSubtitleTime.
        /// </summary>
        public long MinSubtitleTime = 100;
        public long MaxSubtitleTime = 4000;
        private List<SubtitleInfo> subtitleList = new List<SubtitleInfo>();
        /// <summary>
        /// Filled elsewhere from this list; this class only creates it.
        /// </summary>
        public ObservableCollection<SubtitleInfo> TrackSubtitleInfos { get; set; } = new ObservableCollection<SubtitleInfo>();
        public ObservableCollection<TranslateInfo> TranslateInfos {
            get => translateInfos;
            set => Set(() => TranslateInfos, ref translateInfos, value);
        }
        public ICollectionView SubtitleView { get; set; }

        /// <summary>The subtitles on the track (raised when they change so the view redraws the track).</summary>
        public ICollectionView TrackList => SubtitleView;

        /// <summary>The find text a new source starts with.</summary>
        public string SearchDefault => string.Empty;

        public ObservableCollection<SubtitleRecord> SubtitleRecords { get; set; } = new ObservableCollection<SubtitleRecord>();
        public ICollectionView SubtitleRecordsView { get; set; }
        public string RecordFilterText {
            get => recordFilterText;
            set => Set(() => RecordFilterText, ref recordFilterText, value);
        }
        /// <summary>
        /// Choosing a different language clears IsSelected on every TranslateInfo, marks the new
        /// one, and copies its subtitles into SubtitleList before refreshing the view, so the list,
        /// the track and HasSubtitle all follow the chosen language. Assigning the same object
        /// again or null leaves SubtitleList as it is.
        /// </summary>
        public TranslateInfo CurrentTranslate {
            get => currentTranslate;
            set {
                if (value != null)
                {
                    if (value != currentTranslate)
                    {
                        TranslateInfos.ToList().ForEach(o => o.IsSelected = false);
                        value.IsSelected = true;
                        SubtitleList.Clear();
                        SubtitleList.AddRange(value.SubtitleList);
                        SubtitleViewRefresh();
                        RaisePropertyChanged(nameof(HasSubtitle));
                    }
                }
                Set(() => CurrentTranslate, ref currentTranslate, value);
            }
        }
        public bool IsConverting {
            get => isConverting;
            set => Set(() => IsConverting, ref isConverting, value);
        }
        public bool ShowLangSelect {
            get => showLangSelect;
            set => Set(() => ShowLangSelect, ref showLangSelect, value);
        }
        /// <summary>
        /// Every language key the selectors offer; LoadLangSelectInfos builds one LangSelectInfo
        /// per key and shares that object among the selector collections.
        /// </summary>
        public string[] convertAllLangs = new string[]{
            "origin",
            "cn",
            "en",
            "tw",
            "fr",
            "ja",
            "pt",
            "es",
            "de",
            "more",
            "fa",
            "ru",
            "vi",
            "ar",
            "hi",
            "it",
            "id",
            "ur",
            "th",
            "ko",
            "nl",
            "ms",
            "tr",
            "bn",
            "pl",
            "el",
            "uz",
            "ro",
            "cs",
            "he",
            "uk",
            "ca",
            "bg",
        };
        /// <summary>
        /// Keys that have their own entry in LangSelect; any other key is shown through the shared
        /// "more" entry, whose Lang is overwritten with the picked key.
        /// </summary>
        public string[] convertLangs = new string[]
        {
            "origin",
            "cn",
            "en",
            "tw",
            "fr",
            "ja",
            "pt",
            "es",
            "de",
            "more",
        };
        public ObservableCollection<LangSelectInfo> LangAllSelectInfos { get; set; }
        public ObservableCollection<LangSelectInfo> LangSelectSingleInfos { get; set; }
        public ObservableCollection<LangSelectInfo> LangSelectDoubleInfos { get; set; }
        public ObservableCollection<LangSelectInfo> LangSelectMoreInfos { get; set; }
        /// <summary>
        /// Clears IsSelected on the old entry and sets it on the new one, then copies the entry
        /// into the conversion settings: ConvertLang gets the language to convert to and
        /// ConvertMarkLang the entry key. For the "more" entry these differ, e.g. Key "more" with
        /// Lang "ko". Null falls back to "origin" for both.
        /// </summary>
        public LangSelectInfo CurrentLangSelectInfo {
            get => currentLangSelectInfo;
            set
            {
                if (currentLangSelectInfo != null)
                    currentLangSelectInfo.IsSelected = false;
                Set(() => CurrentLangSelectInfo, ref currentLangSelectInfo, value);
                if (value != null)
                {
                    value.IsSelected = true;
                    ConvertLang = value.Lang;
                    ConvertMarkLang = value.Key;
                }
                else
                {
                    ConvertMarkLang = ConvertLang = "origin";
                }
            }
        }
        /// <summary>
        /// A value from the drop-down goes through LangSelect; when that lands on a key in
        /// convertLangs, LangSelect sets this back to null, and the null assignment returns without
        /// recursing further.
        /// </summary>
        public LangSelectInfo CurrentDropLangSelectInfo {
            get => currentDropLangSelectInfo;
            set
            {
                Set(() => CurrentDropLangSelectInfo, ref currentDropLangSelectInfo, value);
                if (value != null)
                {
                    LangSelect(value.Lang);
                }
            }
        }
        LangSelectInfo currentDropLangSelectInfo = null;
        public string ConvertLang {
            get => convertLang;
            set => Set(() => ConvertLang, ref convertLang, value);
        }
        public string ConvertMarkLang {
            get => convertMarkLang;
            set => Set(() => ConvertMarkLang, ref convertMarkLang, value);
        }
        private string convertLang = "origin";
        private string convertMarkLang = "origin";
        public List<SubtitleStyle> SubtitleStyles { get; set; }
        public string ExportType {
            get => exportType;
            set => Set(() => ExportType, ref exportType, value);
        }
        public List<string> ExportTypes {
            get => exportTypes;
            set => Set(() => ExportTypes, ref exportTypes, value);
        }
        public bool IsChoosingExportFile {
            get => isChoosingExportFile;
            set => Set(() => IsChoosingExportFile, ref isChoosingExportFile, value);
        }
        public bool IsStyling {
            get => isStyling;
            set => Set(() => IsStyling, ref isStyling, value);
        }
        public SegmentText SegmentStyle {
            get => segmentStyle;
            set
            {
                if (segmentStyle != null)
                    segmentStyle.PropertyChanged -= SegmentStylePropertyChanged;
                Set(() => SegmentStyle, ref segmentStyle, value);
                if (segmentStyle != null)
                {
                    segmentStyle.PropertyChanged += SegmentStylePropertyChanged;
                }
            }
        }
        public double ScreenHeight {
            get => screenHeight;
            set => Set(() => ScreenHeight, ref screenHeight, value);
        }
        public bool ShowTwoLang {
            get => showTwoLang;
            set => Set(() => ShowTwoLang, ref showTwoLang, value);
        }
        /// <summary>
        /// True when no language is shown or the background box is turned off; the ASS renderer
        /// receives it, and StyleChanged uses it to decide whether subtitle sizes must be measured.
        /// SegmentStyle is assigned in the constructor, so it is not null here.
        /// </summary>
        public bool IsSingleBackgroud => CurrentTranslate == null || !SegmentStyle.BackgroundDataStyle.ShowBackground;
        public bool HasSubtitle {
            get => SubtitleList != null && SubtitleList.Count > 0;
        }
        /// <summary>
        /// CanExportVideo, CanExportText and CanExport are derived values; the RaisePropertyChanged
        /// override raises them again whenever ExportType, HasSource or HasSubtitle changes.
        /// </summary>
        public bool CanExportVideo {
            get => HasSubtitle && ExportType == "mp4";
        }
        public bool CanExportText {
            get => HasSubtitle && ExportType != "mp4";
        }
        public bool CanExport {
            get => HasSubtitle && HasSource;
        }
        public OperateProgress ConvertProgress {
            get => convertProgress;
            set => Set(() => ConvertProgress, ref convertProgress, value);
        }
        public string OutputName { get; set; }
        /// <summary>
        /// Player position in seconds, or 0 while no player server or source is present;
        /// serverPropertyChanged turns it into a frame position for the playhead.
        /// </summary>
        public double Progress {
            get => PlayerVM?.PlayerServer != null && HasSource ? PlayerVM.PlayerServer.Progress : 0;
        }
        public bool CanInsert {
            get => canInsert;
            set => Set(() => CanInsert, ref canInsert, value);
        }
        public bool CanDelete {
            get => canDelete;
            set => Set(() => CanDelete, ref canDelete, value);
        }
        public string LimitedTip {
            get => limitedTip;
            set => Set(() => LimitedTip, ref limitedTip, value);
        }
        public bool IsSaving {
            get => isSaving;
            set => Set(() => IsSaving, ref isSaving, value);
        }
        /// <summary>
        /// Text saved with the history record: the Lang of the shown translation, or
        /// "Lang,OtherLang" when two languages are paired, or an empty string when nothing is
        /// shown.
        /// </summary>
        public string CurrentLang {
            get
            {
                if (CurrentTranslate != null)
                {
                    if (CurrentTranslate.IsDouble)
                    {
                        return CurrentTranslate.Lang + "," + CurrentTranslate.OtherLang;
                    }
                    else
                    {
                        return CurrentTranslate.Lang;
                    }
                }
                return "";
            }
        }
        public Visibility HistoryPageVisbility {
            get => historyPageVisbility;
            set => Set(ref historyPageVisbility, value);
        }
        public int RecordColumns {
            get => recordColumns;
            set => Set(() => RecordColumns, ref recordColumns, value);
        }
        /// <summary>
        /// Set by AddSubtitleCommandImpl to the newly inserted entry and announced so the view can
        /// bring that entry into sight.
        /// </summary>
        public SubtitleInfo LocationInfo { get; set; }
        public SubtitleInfo SelectedItem {
            get => selectedItem;
            set
            {
                if (selectedItem != null)
                {
                    #region
                    #endregion
                }
                if (value != selectedItem)
                {
                    if (value != null)
                    {
                        #region
                        #endregion
                    }
                    else
                    {
                        #region
                        #endregion
                    }
                    Set(() => SelectedItem, ref selectedItem, value);
                }
            }
        }
        public ICommand EditCommand { get; private set; }
        public ICommand CopyCommand { get; private set; }
        public ICommand PlayCommand { get; private set; }
        public AsyncRelayCommand<object> ConvertCommand { get; private set; }
        public ICommand StyleCommand { get; private set; }
        public ICommand StyleSetCommand { get; private set; }
        public ICommand LangSelectCommand { get; private set; }
        public ICommand LangBtnSelectCommand { get; private set; }
        public ICommand FuctionCommand { get; private set; }
        public AsyncRelayCommand<object> RetryConvertCommand { get; private set; }
        public ICommand TrackZoomCommand { get; private set; }
        public ICommand AddSubtitleCommand { get; private set; }
        public RelayCommand<object> DeleteSubtitleCommand { get; private set; }
        public RelayCommand BackCommand { get; private set; }
        public RelayCommand<object> RecordClickCommand { get; private set; }
        public RelayCommand<object> DeleteRecordCommand { get; private set; }
        public RelayCommand NewProjectCommand { get; private set; }
        public RelayCommand RecordEnterCommand { get; private set; }
        public RelayCommand RecordSaveCommand { get; private set; }
        public RelayCommand<object> ImportSrtCommand { get; private set; }
        #region Member
        ObservableCollection<TranslateInfo> translateInfos = new ObservableCollection<TranslateInfo>();
        string recordFilterText;
        bool isConverting = false;
        bool showLangSelect = false;
        TranslateInfo currentTranslate;
        LangSelectInfo currentLangSelectInfo;

        List<string> exportTypes = new List<string> { "mp4", "srt", "txt" };

        string exportType = "mp4";
        bool isChoosingExportFile = false;

        bool isStyling = false;

        SegmentText segmentStyle;
        double screenHeight = 0;
        bool showTwoLang = false;

        string limitedTip;
        OperateProgress convertProgress = new OperateProgress();
        bool canInsert = true;
        bool canDelete = false;
        bool isSaving = false;
        Visibility historyPageVisbility = Visibility.Collapsed;
        int recordColumns = 3;
        SubtitleInfo selectedItem;
        /// <summary>
        /// Re-entry guard for StyleSetCommandImpl, so a style click that arrives while a style is
        /// still being applied is dropped.
        /// </summary>
        bool isSetting = false;
        private readonly object _lockObject = new object();
        private Throttler throttler;
        /// <summary>
        /// Timer that clears LimitedTip after two seconds; LimiteTip creates it on first use and
        /// sets it back to null when it fires.
        /// </summary>
        System.Timers.Timer tipTimer;

        #endregion
        /// <summary>
        /// Setup order matters: the lists and SubtitleView exist before SegmentStyle is assigned,
        /// because the style handler and LoadSubtitleStyle read them, and LoadLangSelectInfos runs
        /// last so the "origin" entry ends up selected and ConvertLang equals "origin".
        /// </summary>
        public VideoAISubtitleViewModel()
        {

            LangAllSelectInfos = new ObservableCollection<LangSelectInfo>();
            LangSelectSingleInfos = new ObservableCollection<LangSelectInfo>();
            LangSelectDoubleInfos = new ObservableCollection<LangSelectInfo>();
            LangSelectMoreInfos = new ObservableCollection<LangSelectInfo>();

            ShowResetBtn = false;
            TranslateInfos = new ObservableCollection<TranslateInfo>();
            SubtitleList = new List<SubtitleInfo>();
            // The default view wraps a plain List that raises no change events, so every change to
            // SubtitleList has to be followed by SubtitleViewRefresh for the list and track to
            // update.
            SubtitleView = CollectionViewSource.GetDefaultView(SubtitleList);
            (SubtitleView as ListCollectionView).NewItemPlaceholderPosition = System.ComponentModel.NewItemPlaceholderPosition.None;
            SubtitleView.SortDescriptions.Add(new SortDescription { PropertyName = "BeginTime", Direction = ListSortDirection.Ascending });
            // Refresh raises a Reset on the view, so this handler keeps HasSubtitle and the export
            // flags current after each refresh.
            SubtitleView.CollectionChanged += viewCollectionChanged;

            SubtitleRecordsView = CollectionViewSource.GetDefaultView(SubtitleRecords);
            // Keeps only records whose DisplayName contains RecordFilterText, ignoring case; an
            // empty filter keeps every record. The RaisePropertyChanged override refreshes the
            // view when the filter text changes.
            SubtitleRecordsView.Filter = o =>
            {
                var info = o as SubtitleRecord;
                if (!string.IsNullOrEmpty(RecordFilterText))
                {
                    return info.DisplayName.Contains(RecordFilterText, StringComparison.OrdinalIgnoreCase);
                }
                return true;
            };
            EditCommand = new RelayCommand<object>(param => EditCommandImpl(param));
            CopyCommand = new RelayCommand<object>(param => CopyCommandImpl(param));
            PlayCommand = new RelayCommand<object>(param => PlayCommandImpl(param));
            ConvertCommand = new AsyncRelayCommand<object>(param => ConvertCommandImpl(param));
            StyleCommand = new RelayCommand<object>(param => StyleCommandImpl(param));
            StyleSetCommand = new RelayCommand<object>(param => StyleSetCommandImpl(param));
            LangSelectCommand = new RelayCommand<object>(param => LangSelectCommandImpl(param));
            LangBtnSelectCommand = new RelayCommand<object>(param => LangBtnSelectCommandImpl(param));
            FuctionCommand = new RelayCommand<object>(param => FuctionCommandImpl(param));
            RetryConvertCommand = new AsyncRelayCommand<object>(param => RetryConvertCommandImpl(param));
            BackCommand = new RelayCommand(BackCommandImpl);
            RecordClickCommand = new RelayCommand<object>(param => RecordClickCommandImpl(param));
            DeleteRecordCommand = new RelayCommand<object>(param => DeleteRecordCommandImpl(param));
            NewProjectCommand = new RelayCommand(() => NewProjectCommandImpl());
            RecordEnterCommand = new RelayCommand(() => RecordEnterCommandImpl());
            RecordSaveCommand = new RelayCommand(() => RecordSaveCommandImpl());
            ImportSrtCommand = new RelayCommand<object>(param => ImportSrtCommandImpl(param));
            TrackZoomCommand = new RelayCommand<object>(param => TrackZoomCommandImpl(param));
            AddSubtitleCommand = new RelayCommand<object>(param => AddSubtitleCommandImpl(param));
            DeleteSubtitleCommand = new RelayCommand<object>(param => DeleteSubtitleCommandImpl(param));

            // Player property changes are routed to serverPropertyChanged, which moves the
            // playhead and scrolls the list as playback advances.
            PlayerVM.ServerPropertyChanged = serverPropertyChanged;

            RaisePropertyChanged("HasSubtitle");

            SegmentStyle = new SegmentText();
            SegmentStyle.PropertyChanged += SegmentStylePropertyChanged;
            LoadSubtitleStyle();
            LoadLangSelectInfos();

            throttler = new Throttler(TimeSpan.FromMilliseconds(800));
        }
        /// <summary>
        /// With judgeCalculateSize true, sizes are measured only when a background box is drawn for
        /// paired languages and some non-empty subtitle has no measured AssWidth or AssHeight yet;
        /// otherwise the ASS is rebuilt from the stored sizes. With false, sizes are always
        /// measured again.
        /// </summary>
        private void StyleChanged(bool judgeCalculateSize = true)
        {
            if (judgeCalculateSize)
            {
                var checkAssSize = false;
                if (!IsSingleBackgroud && SubtitleList.Any(o => (o.AssWidth <= 0 || o.AssHeight <= 0) && o.FinalText != ""))
                {
                    checkAssSize = true;
                }
                SetCacheAss(checkAssSize);
            }
            else
            {
                SetCacheAss(true);
            }
        }
        /// <summary>
        /// Maps each style change to the cheapest re-render: Bottom and TextSpace redraw only the
        /// selected subtitle, the listed colour, font-flag and background changes go through
        /// StyleChanged, and any other change (or a null argument) measures all sizes again. The
        /// style is then saved per source file name.
        /// </summary>
        private void SegmentStylePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (canRefresh)
            {
                // No source or no font means nothing can be rendered or saved, so the change is
                // ignored.
                if (SourceItem == null || SegmentStyle.FontFamily == null)
                {
                    return;
                }
                #region
                if (e != null && (e.PropertyName == "Bottom" || e.PropertyName == "TextSpace"))
                {
                    var subtitleInfo = SubtitleList.FirstOrDefault(o => o.IsSelected);
                    if (subtitleInfo != null)
                    {
                        SetCacheAss(subtitleInfo);
                    }
                }
                else
                {
                    if (e != null && (e.PropertyName == "Foreground" ||
                      e.PropertyName == "TextOpacity" ||
                      e.PropertyName == "Alignment" ||
                      e.PropertyName == "IsBold" ||
                      e.PropertyName == "IsItalic" ||
                      e.PropertyName == "IsUnderline" ||
                      e.PropertyName == "ShowBackground" ||
                      e.PropertyName == "BackgroundOpacity"))
                    {

                        StyleChanged(true);
                    }
                    else
                    {
                        SetCacheAss(true);
                    }

                }
                // FontSize changes and a null argument also refresh ScreenHeight from the source
                // height.
                if (e == null || e.PropertyName == "FontSize")
                {
                    CalculateSize();
                }
                #endregion
                SubtileHelper.SaveStyle(SegmentStyle, SourceItem.FileName);
            }
        }
        #region
        /// <summary>
        /// Expects the TextBox of a list row, whose DataContext is the SubtitleInfo; it pauses
        /// playback, seeks to that subtitle, makes it the only editable one and puts the caret at
        /// the end of its text.
        /// </summary>
        private void EditCommandImpl(object obj)
        {
            PlayerVM?.Pause();
            TextBox textBox = obj as TextBox;
            var info = (SubtitleInfo)textBox.DataContext;
            PlayCommand?.Execute(info);
            SetEditState(info);
            textBox.Focus();
            textBox.CaretIndex = textBox.Text.Length;
        }
        private void CopyCommandImpl(object obj)
        {
            CopyToClipboard();
        }
        /// <summary>
        /// Seeks to BeginTime plus AppSettings.PlayInterval, both in milliseconds, converted to
        /// seconds; e.g. BeginTime 5000 with a PlayInterval of 200 seeks to 5.2.
        /// </summary>
        private void PlayCommandImpl(object obj)
        {
            var info = (SubtitleInfo)obj;
            if (info != null)
            {
                var timestap = (info.BeginTime + AppSettings.PlayInterval) / 1000.0;
                SeekTo(timestap);
            }
        }
        /// <summary>
        /// Converts the shown language again as a single language: ConvertLang is pointed at
        /// CurrentTranslate.Lang and the retry flag makes VideoToText skip its "already converted"
        /// check. CurrentTranslate must not be null.
        /// </summary>
        private async Task RetryConvertCommandImpl(object obj)
        {
            ConvertLang = CurrentTranslate.Lang;
            isRetryConvert = true;
            await ConvertCommandImpl(true);
        }
        private void BackCommandImpl()
        {
            RecordFilterText = "";
            HistoryPageVisbility = Visibility.Collapsed;
        }
        /// <summary>
        /// A record whose file no longer exists is ignored and the history page stays open.
        /// </summary>
        private void RecordClickCommandImpl(object obj)
        {
            SubtitleRecord subtitleRecord = obj as SubtitleRecord;
            if (subtitleRecord != null)
            {
                var path = subtitleRecord.FilePath;
                if (File.Exists(path))
                {
                    HistoryPageVisbility = Visibility.Collapsed;
                    ImportFile(path);
                    SubtitleRecord = subtitleRecord;
                }
            }
        }
        private void DeleteRecordCommandImpl(object obj)
        {
            SubtitleRecord subtitleRecord = obj as SubtitleRecord;
            if (subtitleRecord != null)
            {
                // Removes the record from the list and from storage only after the user confirms
                // the dialog.
                if (MessageDialogHelper.Show(
                        DialogType.Cancel, "", Localization.Localization.Get("DeleteTip"),
                        Localization.Localization.Get("OK")))
                {
                    SubtitleRecords.Remove(subtitleRecord);
                    SubtileHelper.DeleteRecord(subtitleRecord);
                }
            }
        }
        private void NewProjectCommandImpl()
        {
            BackCommand?.Execute(null);
        }
        /// <summary>
        /// Opens the history page: any loaded preview is emptied, HasSource is reset, and the
        /// record list is rebuilt from storage so deleted or newly saved records show up.
        /// </summary>
        private void RecordEnterCommandImpl()
        {
            if (HasSource)
            {
                EditeOperate.Instance.PreviewEmpty();
            }
            RecordFilterText = "";
            HasSource = false;
            SubtitleRecords.Clear();
            HistoryPageVisbility = Visibility.Visible;
            var records = SubtileHelper.LoadAllRecords();
            if (records != null && records.Count > 0)
            {
                records.ForEach(o => SubtitleRecords.Add(o));
            }
        }
        private void RecordSaveCommandImpl()
        {
            // Saving needs a loaded source and at least one subtitle; otherwise nothing happens.
            if (HasSource && HasSubtitle)
            {
                IsSaving = true;
                SubtileHelper.SaveRecord(this);
            }
        }
        /// <summary>
        /// A null argument zooms in. TrackZoom is the base-1.2 logarithm of ViewBoxWidth, so each
        /// step scales the track width by 1.2, e.g. 1800 becomes 2160 on zooming in and 1500 would
        /// be raised back to the 1800 minimum on zooming out.
        /// </summary>
        private void TrackZoomCommandImpl(object obj)
        {
            var isZoomIn = Convert.ToBoolean(obj ?? true);
            if (isZoomIn)
            {
                TrackZoom ++;
            }
            else
            {
                TrackZoom--;
            }
        }
        /// <summary>
        /// Inserts an empty subtitle after the given entry, else after the earliest selected one,
        /// else after the last one. The new entry starts at that entry's end and runs to the next
        /// start (or the video end), capped at MaxSubtitleTime. E.g. an entry ending at 5000
        /// followed by one at 12000 gives 5000 to 9000; a following start at 5050 leaves 50 ms,
        /// under MinSubtitleTime, so only a tip is shown. CanInsert stays false meanwhile so
        /// repeated clicks are refused.
        /// </summary>
        private void AddSubtitleCommandImpl(object obj)
        {
            CanInsert = false;
            // An empty list has no anchor to insert after, so adding is only possible once
            // subtitles exist.
            if (SubtitleList.Count == 0)
            {
                CanInsert = true;
                return;
            }
            var info = obj as SubtitleInfo;
            if (info == null)
            {
                info = SubtitleList.Where(o => o.IsSelected).OrderBy(o => o.BeginTime).FirstOrDefault();
            }
            if (info == null)
            {
                info = SubtitleList.OrderByDescending(o => o.BeginTime).FirstOrDefault();
            }

            var beginTime = 0L;
            var endTime = 0L;
            if (info == null)
            {
                beginTime = 0;
            }
            else
            {
                beginTime = info.EndTime;
            }

            // The next subtitle is the first one starting at or after the new start time; the
            // anchor itself starts earlier, so it is not picked.
            var nextInfo = SubtitleList.Where(o => o.BeginTime >= beginTime).OrderBy(o => o.BeginTime).FirstOrDefault();
            if (nextInfo == null)
            {
                endTime = Convert.ToInt64(TotalDuration * 1000);
            }
            else
            {
                endTime = nextInfo.BeginTime;
            }
            var time = endTime - beginTime;
            if (time < MinSubtitleTime)
            {
                // MinSubtitleTime of 100 ms is shown to the user as 0.1 seconds.
                LimiteTip(string.Format(Localization.Localization.Get("MinSubtitleTimeTip"), 0.1));
                CanInsert = true;
                return;
            }
            var duration = Math.Min(time, MaxSubtitleTime);

            var newInfo = new SubtitleInfo(beginTime, beginTime + duration, "")
            {
                MaxTrackWidth = TotalWidth
            };
            CurrentTranslate.SubtitleList.Add(newInfo);
            #region
            SubtitleList.Add(newInfo);
            // In paired display the other language gets its own empty entry with the same times,
            // linked through OtherSubtitleInfo so both texts can be edited side by side.
            if (CurrentTranslate.IsDouble)
            {
                var pairedInfo = new SubtitleInfo(beginTime, beginTime + duration, "")
                {
                    MaxTrackWidth = TotalWidth
                };
                var other = TranslateInfos.FirstOrDefault(o => o.Lang == CurrentTranslate.OtherLang);
                other.SubtitleList.Add(pairedInfo);
                newInfo.IsDouble = true;
                newInfo.OtherSubtitleInfo = pairedInfo;
            }
            #endregion
            // Adds a blank entry with the same times to every other language; languages that
            // already hold one, such as the two just filled, are skipped, and all languages are
            // saved.
            UniformAdd(beginTime, beginTime + duration);
            SubtitleViewRefresh();
            SetEditState(newInfo);
            LocationInfo = newInfo;
            RaisePropertyChanged("LocationInfo");
            // The short delay lets the list create the row and its TextBox before the new entry is
            // played and focused; the work runs back on the UI thread because it touches controls.
            Task.Factory.StartNew(() =>
            {
                Thread.Sleep(600);
                Application.Current.Dispatcher.Invoke(() =>
                {
                    PlayCommand.Execute(newInfo);
                    var textBox = newInfo.InputTextBox as TextBox;
                    if (textBox != null)
                    {
                        textBox.Focus();
                        textBox.CaretIndex = textBox.Text.Length;
                    }
                });
            });
            SetPreviewAss(false);
            CanInsert = true;
        }
        /// <summary>
        /// Deletes the given entry, or every selected one when no entry is passed. Each removal is
        /// applied to the shown list, the current language and, by exact begin and end times, every
        /// other language.
        /// </summary>
        private void DeleteSubtitleCommandImpl(object obj)
        {
            List<SubtitleInfo> infos = new List<SubtitleInfo>();

            var info = obj as SubtitleInfo;
            if (info != null)
            {
                infos.Add(info);
            }
            else
            {
                infos = SubtitleList.Where(o => o.IsSelected).ToList();
            }
            if (infos.Count > 0)
            {
                infos.ForEach(o =>
                {
                    SubtitleList.Remove(o);
                    CurrentTranslate.SubtitleList.Remove(o);
                    UniformDelete(o.BeginTime, o.EndTime);
                });
                SetPreviewAss(false);
                SubtitleViewRefresh();
            }
        }
        #endregion
        public void SubtitleViewRefresh()
        {
            SubtitleView.Refresh();
            RaisePropertyChanged("TrackList");
        }
        /// <summary>
        /// A null argument means single-language conversion. Converting "origin" is always single;
        /// otherwise double mode converts the target language and then shows "origin" paired with
        /// it.
        /// </summary>
        private async Task ConvertCommandImpl(object obj)
        {
            bool isSingle = Convert.ToBoolean(obj ?? true);
            if (isSingle || ConvertLang == "origin")
            {
                await TranslateLang(ConvertLang, new Tuple<string, string>(ConvertLang, ""));
            }
            else
            {
                await TranslateLang(ConvertLang, new Tuple<string, string>("origin",ConvertLang));
            }
        }
        /// <summary>
        /// Runs only when SubtileHelper.LimitSrt allows it, then imports into the selected language
        /// using the same single and double rules as ConvertCommandImpl.
        /// </summary>
        private async void ImportSrtCommandImpl(object obj)
        {
            var isActive = await SubtileHelper.LimitSrt();
            if (!isActive)
                return;
            var isSingle = Convert.ToBoolean(obj ?? true);
            if (isSingle || ConvertLang == "origin")
            {
                ImportSrt(ConvertLang, new Tuple<string, string>(ConvertLang, ""));
            }
            else
            {
                ImportSrt(ConvertLang, new Tuple<string, string>("origin", ConvertLang));
            }
        }
        public async Task TranslateLang(string translateLang, Tuple<string, string> switchLangs)
        {
            PlayerVM?.Pause();
            {
                #region
                // LimitText decides whether conversion may run; when it refuses, IsConverting is
                // reset so the view leaves its converting state.
                if (LimitText( "AI"))
                {
                    await VideoToText(translateLang, switchLangs);
                }
                else
                {
                    IsConverting = false;
                }
                #endregion
            }
        }

        private void StyleCommandImpl(object obj)
        {
            IsStyling = Convert.ToBoolean(obj ?? false);
        }
        /// <summary>
        /// Applies a preset style clicked in the style list; anything that is not a SubtitleStyle
        /// is ignored.
        /// </summary>
        private void StyleSetCommandImpl(object obj)
        {
            if (isSetting)
                return;
            isSetting = true;
            SubtitleStyle subtitleStyle = obj as SubtitleStyle;
            if (subtitleStyle != null)
            {
                StyleSet(subtitleStyle);
            }
            isSetting = false;
        }
        /// <summary>
        /// The "more" entry only opens the wider list and is never selected directly here.
        /// </summary>
        private void LangSelectCommandImpl(object obj)
        {
            var langInfo = obj as LangSelectInfo;
            if (langInfo != null)
            {
                if (langInfo.Key != "more")
                {
                    CurrentLangSelectInfo = langInfo;
                }
            }
        }
        private void LangBtnSelectCommandImpl(object obj)
        {
            var lang = (obj ?? "") as string;
            LangSelect(lang);
        }
        /// <summary>
        /// An empty key or "more" changes nothing. A key in convertLangs selects its own entry; any
        /// other key is written into the shared "more" entry, whose name is refreshed before it is
        /// selected.
        /// </summary>
        public void LangSelect(string lang)
        {
            if (lang == "more" || lang == "")
            {

            }
            else if (convertLangs.Contains(lang))
            {
                CurrentLangSelectInfo = LangAllSelectInfos.FirstOrDefault(o => o.Key == lang);
                CurrentDropLangSelectInfo = null;
            }
            else
            {
                var info = LangAllSelectInfos.FirstOrDefault(o => o.Key == "more");
                info.Lang = lang;
                info.RefreshName();
                CurrentLangSelectInfo = info;
            }
        }
        /// <summary>
        /// Dispatches toolbar functions by name: the translate-select window, find and replace
        /// (after which the preview is redrawn with size measurement and the current subtitles are
        /// saved), or export.
        /// </summary>
        private void FuctionCommandImpl(object obj)
        {
            var function = (obj ?? "") as string;
            if (function == "TranslateSelect")
            {
                TranslateSelectHelper.Show(this);
            }
            else if (function == "FindReplace")
            {
                FindReplaceHelper.Show(this);
                SetPreviewAss(true);
                SaveCurrentSubtitles();
            }
            else if (function == "Export")
            {
                // Export pauses playback first, then, if LimitExport allows it, shows the settings
                // dialog with a default name of the record name, a localized label and a
                // yyyyMMdd-HHmmss time. On OK the chosen folder, name and type are kept, the type
                // becoming only "mp4" or "srt", and the export command runs the ExportCommandImpl
                // override.
                WpsBehaviorHelper.VideotoolsPageButton("click", "main", "export");
                var isPlay = PlayerVM?.PlayerServer?.Playing;
                if (isPlay.Value)
                {
                    PlayerVM?.Pause();
                }
                if (LimitExport())
                {
                    var name = SubtitleRecord.DisplayName + "-" + Localization.Localization.Get("Aisubtitles") + "-" + DateTime.Now.ToString("yyyyMMdd-HHmmss");
                    var exportVM = new SubtitleExportSettingsViewModel(name, OutputDir, ExportType);
                    var result = SubtitleExportSettingsHelper.Show(exportVM);
                    if (result == true)
                    {
                        AppSettings.ExportSaveDir = exportVM.ExportDir;
                        OutputName = exportVM.ExportName;
                        ExportType = exportVM.IsExportVideo ? "mp4" : "srt";
                        ExportCommand?.Execute(null);
                    }
                }
            }
        }
        /// <summary>
        /// Only Progress changes are handled: the playhead is placed at Progress times the frame
        /// rate, e.g. 12.5 s at 30 frames per second gives frame 375, and the list scrolls to the
        /// subtitle at that time.
        /// </summary>
        private void serverPropertyChanged(string propertyName)
        {
            switch (propertyName)
            {
                case "Progress":
                    {
                        PointPosition = Progress * EditeOperate.Instance.FrameRate;
                        ScrollToItem(Progress);
                        break;
                    }
            }
        }
        public void ScrollToItem(double progress)
        {
            if (HostControl != null)
            {
                HostControl.ScrollToItem(progress);
            }
        }
        /// <summary>
        /// Raises the derived properties that depend on the changed one; the names raised here
        /// match none of the branches, so the recursion ends after one level.
        /// </summary>
        public override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
            if (propertyName == "ExportType" || propertyName == "HasSource" || propertyName == "HasSubtitle")
            {
                RaisePropertyChanged("CanExportVideo");
                RaisePropertyChanged("CanExportText");
                RaisePropertyChanged("CanExport");
            }
            else if (propertyName == "CurrentTranslate")
            {
                lock (syncObj)
                {
                }
            }
            else if (propertyName == "RecordFilterText")
            {
                SubtitleRecordsView.Refresh();
            }
        }
        private void viewCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            RaisePropertyChanged("HasSubtitle");
        }
        /// <summary>
        /// Resets sorting to BeginTime ascending and refreshes, so entries whose times were edited
        /// move back into time order.
        /// </summary>
        public void ViewSort()
        {
            SubtitleView.SortDescriptions.Clear();
            SubtitleView.SortDescriptions.Add(new SortDescription { PropertyName = "BeginTime", Direction = ListSortDirection.Ascending });
            SubtitleViewRefresh();
        }
        /// <summary>
        /// After the base import, only the first item is used. Files longer than 3600*3 seconds
        /// (Clip_duration divided by a million) or without audio are rejected, with the loading
        /// indicator closed and a message shown. Otherwise any running conversion is cancelled and
        /// all language, list and style-panel state is reset before the saved subtitles for this
        /// source are loaded.
        /// </summary>
        public async override Task ImportFile(List<TrackItem> videoItems)
        {
            await base.ImportFile(videoItems);
            VideoItem firstItem = videoItems.FirstOrDefault() as VideoItem;
            if (firstItem == null)
                return;
            double fileDuration = firstItem.InnerClipTime.Clip_duration * 1.0 / 1000 / 1000;
            if (fileDuration > 3600 * 3)
            {
                fileLoad.Close();
                ConvertFailDialog.ShowDialog(string.Format(Localization.Localization.Get("ImportFail2Tip"), 3), "", Localization.LangEx.Get("OK"),false);
                return;
            }
            if (firstItem.Task.AudioCount == 0)
            {
                fileLoad.Close();
                ConvertFailDialog.ShowDialog(Localization.Localization.Get("ImportNotAudioFailTip"), "", Localization.LangEx.Get("OK"),false);
                return;
            }
            #region
            if (ConvertProgress.IsOperating)
            {
                ConvertProgress.IsOperating = false;
                VideoTextHelper.CancelAutoToText();
            }
            #endregion
            ShowLangSelect = true;
            SubtitleList.Clear();
            TranslateInfos.Clear();
            CurrentTranslate = null;
            IsStyling = false;
            LoadLangSelectInfos();
            FilePath = firstItem.DescriptionBase.FullPath;
            SourceItem = firstItem;
            CalculateSize();
            RaisePropertyChanged("SearchDefault");
            RaisePropertyChanged("HasSubtitle");
            SetPreview(false, 0);
            HasSource = true;
            // The backing fields are set to 1 directly so the TotalDuration assignment below
            // always counts as a change, and the TotalWidth setter then takes its ViewBoxWidth ==
            // 1 branch to compute the first zoom level.
            viewBoxWidth = 1;
            totalWidth = 1;
            totalDuration = 1;
            // Math.Max keeps the duration at least one second, so TotalWidth and the zoom bounds
            // stay positive.
            TotalDuration = Math.Max(1, firstItem.DescriptionBase.DurationValue.TotalSeconds);
            RaisePropertyChanged("SacleRevertX");
            SubtitleViewRefresh();

            // Loads the subtitles saved for this source, if any, after all fields it depends on
            // have been reset.
            SubtileHelper.LoadSubtitleInfo(this);
        }
        public void CalculateSize()
        {
            if (SourceItem != null)
            {
                ScreenHeight = SourceItem.DescriptionBase.Height;

            }
        }
        #region
        /// <summary>
        /// Converts only when the language is missing or a retry was asked for; otherwise the
        /// existing result is reused and isSuccess stays true. "origin" is passed to AutoToText as
        /// an empty language. On success the new list replaces any entry of the same language, is
        /// aligned to existing timing, saved, and shown with switchLangs; on failure it calls
        /// itself again while VideoTextHelper.IsRetry is set.
        /// </summary>
        public async Task VideoToText(string translateLang, Tuple<string, string> switchLangs)
        {
            PlayerVM?.Pause();
            bool isSuccess = true;
            if (!TranslateInfos.Any(o => o.Lang == translateLang) || isRetryConvert)
            {
                isRetryConvert = false;
                var lang = translateLang == "origin" ? "" : translateLang;
                ConvertProgress.Progress = 0;
                var subtitles = await VideoTextHelper.AutoToText(SourceItem, lang, ConvertProgress, !VideoTextHelper.IsRetry);
                IsConverting = false;
                isSuccess = subtitles != null && subtitles.Count > 0;
                if (isSuccess)
                {
                    foreach (var item in subtitles)
                    {
                        item.MaxTrackWidth = TotalWidth;
                    }
                    var translateInfo = new TranslateInfo
                    {
                        Lang = translateLang,
                        Name = LangHelper.GetConvertName(translateLang)
                    };
                    translateInfo.SubtitleList.AddRange(subtitles);
                    // Removing the old entry before aligning means the new list is aligned against
                    // the other languages and not against its own earlier version.
                    var info = TranslateInfos.FirstOrDefault(o => o.Lang == translateLang);
                    if (info != null)
                        TranslateInfos.Remove(info);
                    // Alignment happens before the new language is added, so on the first
                    // conversion TranslateInfos is empty and AlignTranslateInfo returns without
                    // changes.
                    AlignTranslateInfo(translateInfo);
                    TranslateInfos.Add(translateInfo);
                    SubtileHelper.SaveSubtitles(translateInfo, SourceItem.DescriptionBase.FullPath);
                }
            }
            ConvertProgress.IsOperating = false;
            if (isSuccess)
            {
                RefreshLangtranslated(translateLang);
                SwitchLangShow(switchLangs.Item1, switchLangs.Item2);
                ShowLangSelect = false;
                SubtileHelper.SaveRecordJson(this);
            }
            else if (VideoTextHelper.IsRetry)
            {
                await VideoToText(translateLang, switchLangs);
            }
        }
        /// <summary>
        /// With no path a file dialog asks for one; cancelling leaves the path empty, File.Exists
        /// is false and nothing happens. Entries ending after the video are dropped, e.g. with a 60
        /// s video an entry ending at 60500 ms is left out. The rest replaces the language's list,
        /// is aligned, saved and shown; an empty result shows a failure message.
        /// </summary>
        public void ImportSrt(string translateLang, Tuple<string, string> switchLangs, string srtPath = "")
        {
            PlayerVM?.Pause();
            if (srtPath == "")
            {
                OpenFileDialog dialog = new OpenFileDialog();
                dialog.Filter = "Srt Files|*.srt";
                dialog.Multiselect = false;
                var result = dialog.ShowDialog();
                if (result == true)
                {
                    srtPath = dialog.FileName;
                }
            }
            if (File.Exists(srtPath))
            {
                var srtSubsAll = SubtileHelper.LoadSRT(srtPath);
                var duration = SourceItem.DescriptionBase.DurationValue.TotalMilliseconds;
                var srtSubs = srtSubsAll.Where(o => o.EndTime <= duration).ToList();
                if (srtSubs != null && srtSubs.Count > 0)
                {

                    srtSubs.ForEach(o => o.MaxTrackWidth = TotalWidth);
                    var translateInfo = new TranslateInfo
                    {
                        Lang = translateLang,
                        Name = LangHelper.GetConvertName(translateLang),
                    };
                    translateInfo.SubtitleList.AddRange(srtSubs);
                    var info = TranslateInfos?.FirstOrDefault(o => o.Lang == translateLang);
                    if (info != null)
                        TranslateInfos?.Remove(info);
                    AlignTranslateInfo(translateInfo);
                    TranslateInfos?.Add(translateInfo);
                    SubtileHelper.SaveSubtitles(translateInfo, SourceItem.DescriptionBase.FullPath);
                    RefreshLangtranslated(translateLang);
                    SubtileHelper.SaveRecordJson(this);
                    SwitchLangShow(switchLangs.Item1, switchLangs.Item2);
                    ShowLangSelect = false;
                }
                else
                {
                    ConvertFailDialog.ShowDialog(Localization.LangEx.Get("SrtAnalyzeFail"), "", Localization.LangEx.Get("OK"),false);
                }
            }
        }
        /// <summary>
        /// Shows an existing language without touching its pairing; an unknown language leaves the
        /// display unchanged.
        /// </summary>
        public void DoTranslateInfo(string lang)
        {
            var info = TranslateInfos.FirstOrDefault(o => o.Lang == lang);
            if (info != null)
            {
                CurrentTranslate = info;
            }
        }
        #endregion
        #region
        /// <summary>
        /// The player position is kept so the preview can be restored after export. Video export
        /// redraws the ASS with size measurement and renders the source at its own width and height
        /// with the subtitles; "srt" and "txt" write the text only.
        /// </summary>
        protected async override Task<bool> ExportCommandImpl()
        {
            var frontProress = Progress;
            if (!await base.ExportCommandImpl())
            {
                return false;
            }
            IsUpload = false;
            var outPath = Path.Combine(OutputDir, OutputName + "." + ExportType);
            if (string.IsNullOrEmpty(outPath))
                return false;
            switch (ExportType)
            {
                case "mp4":
                    {
                        SetPreviewAss(true);
                        Export(new List<VideoItem> { SourceItem }, new System.Windows.Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height), outPath,
                       Localization.Localization.Get("Aisubtitles"), SubtitleList);
                        break;
                    }
                case "srt":
                case "txt":
                    ExportText(SubtitleList, outPath, Localization.Localization.Get("Aisubtitles"));
                    break;
            }
            SetPreview(false, frontProress);
            SeekTo(frontProress);
            return true;
        }
        /// <summary>
        /// Same as the local export, except the file goes to OutputCloudDir under a name built from
        /// the source file name, a localized label and a yyyyMMdd-HHmmss time, and IsUpload is set
        /// for the upload path.
        /// </summary>
        protected async override Task<bool> ExportCloudCommandImpl(object obj)
        {
            IsChoosingExportFile = false;
            var frontProress = Progress;
            if (!await base.ExportCloudCommandImpl(obj))
            {
                return false;
            }
            IsUpload = true;
            var outPath = Path.Combine(OutputCloudDir, Path.GetFileNameWithoutExtension(FilePath) + "-" +
                  Localization.Localization.Get("Aisubtitles") + "-" + DateTime.Now.ToString("yyyyMMdd-HHmmss") + "." + ExportType);
            switch (ExportType)
            {
                case "mp4":
                    {
                        SetPreviewAss(true);
                        Export(new List<VideoItem> { SourceItem }, new System.Windows.Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height), outPath,
                       Localization.Localization.Get("Aisubtitles"), SubtitleList);
                        break;
                    }
                case "srt":
                case "txt":
                    ExportText(SubtitleList, outPath, Localization.Localization.Get("Aisubtitles"));
                    break;
            }
            SetPreview(false, frontProress);
            SeekTo(frontProress);
            return true;
        }
        #endregion
        /// <summary>
        /// Only one subtitle can be edited at a time, so input is turned off on every entry before
        /// the given one is enabled; null ends editing and redraws the preview without measuring
        /// sizes.
        /// </summary>
        public void SetEditState(SubtitleInfo subtitleInfo)
        {
            SubtitleList.Where(o => o.CanInput).ToList().ForEach(o => o.CanInput = false);
            if (subtitleInfo != null)
            {
                subtitleInfo.CanInput = true;
            }
            else
            {
                SetPreviewAss(false);
            }
        }
        /// <summary>
        /// Copies the shown subtitles as SRT text and confirms with a toast; an empty list does
        /// nothing.
        /// </summary>
        public void CopyToClipboard()
        {
            if (SubtitleList != null && SubtitleList.Count > 0)
            {
                Clipboard.SetText(SubtitleCommon.GetSrtText(SubtitleList));
                LoadToast(Localization.Localization.Get("CopySuccess"));
            }
        }
        public override void EnterIntoFunction()
        {
            base.EnterIntoFunction();
            HistoryPageVisbility = Visibility.Collapsed;
            RecordFilterText = "";
        }
        /// <summary>
        /// Rebuilds all selector lists from convertAllLangs, sharing one object per key, so
        /// IsSelected and IsTranslated set through one list show in all of them. The single list
        /// holds every key but "more", the double list also leaves out "origin", and the more list
        /// holds the keys not in convertLangs. Selection returns to "origin".
        /// </summary>
        public void LoadLangSelectInfos()
        {
            LangAllSelectInfos.Clear();
            LangSelectSingleInfos.Clear();
            LangSelectDoubleInfos.Clear();
            LangSelectMoreInfos.Clear();
            convertAllLangs.ToList().ForEach(o =>
            {
                var info = new LangSelectInfo(o);
                LangAllSelectInfos.Add(info);
                if (o != "more")
                {
                    LangSelectSingleInfos.Add(info);
                    if (o != "origin")
                    {
                        LangSelectDoubleInfos.Add(info);
                    }
                }
                if (!convertLangs.Contains(o))
                {
                    LangSelectMoreInfos.Add(info);
                }
            });
            CurrentLangSelectInfo = LangAllSelectInfos.FirstOrDefault(o => o.Key == "origin");
        }
        /// <summary>
        /// Marks a language in the single list as already converted; a language that has no entry
        /// there is ignored.
        /// </summary>
        public void RefreshLangtranslated(string lang)
        {
            var info = LangSelectSingleInfos.FirstOrDefault(o => o.Lang == lang);
            if (info != null)
            {
                info.IsTranslated = true;
            }
        }
        /// <summary>
        /// Reads every top-level .json file under SubtitleStyle in the application root, orders the
        /// styles by Order, and loads each thumbnail at a height of 50.
        /// </summary>
        public void LoadSubtitleStyle()
        {

            var dir = Path.Combine(App.RootDir, "SubtitleStyle");
            SubtitleStyles = Directory.EnumerateFiles(dir,
                 "*.json", SearchOption.TopDirectoryOnly).Select(file => File.ReadAllText(file).JsonFromString<SubtitleStyle>(null, DefaultValueHandling.Ignore)).OrderBy(o => o.Order).ToList();
            SubtitleStyles.ForEach(style => style.PicSource = ImageHelper.GetBitmapImageWithHeight(Path.Combine(dir, style.Thumbnail), 50));
        }
        /// <summary>
        /// Records whether a stroke was shown before, applies the preset with change handling
        /// switched off, saves the style once, then re-renders. When the preset turns the stroke on
        /// or off, StyleChanged is called with false so sizes are measured again; otherwise only
        /// missing sizes are measured.
        /// </summary>
        public void StyleSet(SubtitleStyle subtitleStyle)
        {
            canRefresh = false;
            var isCalculateSize = SegmentStyle.StrokeDataStyle.ShowStroke;
            #region  
            SegmentStyle.TextOpacity = 1;
            SegmentStyle.Foreground = new SolidColorBrush(subtitleStyle.SolidColor);
            SegmentStyle.BackgroundDataStyle.SetPropertyValue(subtitleStyle.BackgroundStyle);
            SegmentStyle.ShadowDataStyle.SetPropertyValue(subtitleStyle.ShadowStyle);
            SegmentStyle.StrokeDataStyle.SetPropertyValue(subtitleStyle.StrokeStyle);
            SegmentStyle.SecondStrokeDataStyle.SetPropertyValue(subtitleStyle.SecondStrokeStyle);
            #endregion
            canRefresh = true;
            SubtileHelper.SaveStyle(SegmentStyle, SourceItem.FileName);

            StyleChanged(isCalculateSize == SegmentStyle.StrokeDataStyle.ShowStroke);
        }
        #region
        /// <summary>
        /// Shows Lang and copies its subtitles into the list. For "origin" an empty OtherLang
        /// clears any pairing, while a known OtherLang pairs each entry with the other language's
        /// entry of identical begin and end times, null where none exists; AlignSubtitles makes
        /// those times match. An unknown Lang falls back to the first language.
        /// </summary>
        public void SwitchLangShow(string Lang, string OtherLang = "")
        {
            CurrentTranslate = TranslateInfos.FirstOrDefault(o => o.Lang == Lang);
            if (CurrentTranslate != null && Lang =="origin")
            {
                if (OtherLang == "")
                {
                    CurrentTranslate.OtherLang = "";
                    CurrentTranslate.IsDouble = false;
                    CurrentTranslate.SubtitleList.ForEach(o =>
                    {
                        o.OtherSubtitleInfo = null;
                        o.IsDouble = false;
                    });
                }
                else
                {
                    var otherTranslate = TranslateInfos.FirstOrDefault(o => o.Lang == OtherLang);
                    if (otherTranslate != null)
                    {
                        CurrentTranslate.OtherLang = OtherLang;
                        CurrentTranslate.IsDouble = true;
                        if (otherTranslate != null)
                        {
                            CurrentTranslate.SubtitleList.ForEach(o =>
                            {
                                o.OtherSubtitleInfo = otherTranslate.SubtitleList.FirstOrDefault(p => p.BeginTime == o.BeginTime && p.EndTime == o.EndTime);
                                o.IsDouble = true;
                            });
                        }
                    }
                }
            }
            if (CurrentTranslate == null)
            {
                CurrentTranslate = TranslateInfos.FirstOrDefault();
            }
            // Selects the subtitle under the playhead: Progress 12.5 gives 12500 ms, which selects
            // an entry from 12000 to 13000. When none covers that time the previous selection is
            // kept.
            var subtitle = SubtitleList.Where(o => o.BeginTime <= Progress * 1000 && o.EndTime > Progress * 1000).FirstOrDefault();
            if (subtitle != null)
            {
                SubtitleList.ForEach(o => o.IsSelected = false);
                subtitle.IsSelected = true;
            }
            SubtileHelper.FreshSaveRecordJson(SourceItem, SubtitleRecord, CurrentLang);
            SetPreviewAss();
        }
        #endregion
        public override void ExecuteFunction(string para, object obj = null)
        {
            switch (para)
            {
                case "ScrollToItem":
                    SeekTo(Convert.ToDouble(obj ?? 0));
                    break;
            }
        }
        /// <summary>
        /// Refreshes the preview at the current position and play state; PlayerVM and its server
        /// must exist here.
        /// </summary>
        public void SetPreview()
        {
            var isPlay = PlayerVM?.PlayerServer?.Playing;
            SetPreview(isPlay.Value, Progress);
        }
        public void SetPreview(bool playing, double progress)
        {
            PlayerService.Preview(SourceItem, playing, progress);
            SetPreviewAss();
        }
        /// <summary>
        /// AssCommon holds the style in a static field, so it is set before each render; the list
        /// is drawn at the source size, or 0 by 0 with no source.
        /// </summary>
        public void SetPreviewAss(bool calculateSize = true)
        {
            var size = SourceItem == null ? new System.Windows.Size(0, 0)
                        : new System.Windows.Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height);
            AssCommon.segmentStyle = null;
            AssCommon.segmentStyle = SegmentStyle;
            AssCommon.SetPreviewAss(SubtitleList, size, IsSingleBackgroud, calculateSize);
        }
        public void SetCacheAss(bool calculateSize = true)
        {
            var size = SourceItem == null ? new System.Windows.Size(0, 0)
                        : new System.Windows.Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height);
            AssCommon.segmentStyle = null;
            AssCommon.segmentStyle = SegmentStyle;
            AssCommon.SetPreviewAss(SubtitleList, size, IsSingleBackgroud, calculateSize);
        }
        /// <summary>
        /// Redraws only one subtitle, as used for position and spacing changes.
        /// </summary>
        public void SetCacheAss(SubtitleInfo subtitleInfo)
        {
            var size = SourceItem == null ? new System.Windows.Size(0, 0)
                        : new System.Windows.Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height);
            AssCommon.segmentStyle = null;
            AssCommon.segmentStyle = SegmentStyle;
            AssCommon.SetCacheAss(subtitleInfo, size, IsSingleBackgroud);
        }
        /// <summary>
        /// Besides the base cleanup, cancels any running conversion, empties the list and clears
        /// the ASS overlay so no old subtitles stay on screen.
        /// </summary>
        public override void SwitchCancel()
        {
            base.SwitchCancel();
            VideoTextHelper.CancelAutoToText();
            SubtitleList.Clear();
            AssCommon.SetEmptyAss();
            RaisePropertyChanged("HasSubtitle");
        }
        /// <summary>
        /// Shows the tip for two seconds; a new tip within that time restarts the countdown. The
        /// timer fires on a worker thread, so the text is cleared through the dispatcher.
        /// </summary>
        public void LimiteTip(string tip)
        {
            LimitedTip = tip;
            if (tipTimer == null)
            {
                tipTimer = new System.Timers.Timer(2000);
                tipTimer.Elapsed += (s, e) =>
                {
                    Application.Current?.Dispatcher?.Invoke(new Action(() =>
                    {
                        LimitedTip = "";
                    }));
                    tipTimer.Stop();
                    tipTimer = null;
                };
                tipTimer.Start();
            }
            else
            {
                tipTimer.Stop();
                tipTimer.Start();
            }
        }
        #region
        double totalDuration;
        double totalWidth = 1;

        double pointPosition = 0;


        /// <summary>
        /// Setting the duration in seconds also sets TotalWidth in frames, e.g. 60 s at 30 frames
        /// per second gives 1800.
        /// </summary>
        public double TotalDuration {
            get
            {
                return totalDuration;
            }
            set
            {
                Set(() => TotalDuration, ref totalDuration, value);
                TotalWidth = Math.Round(value * EditeOperate.Instance.FrameRate, 0);
            }
        }
        /// <summary>
        /// Caps the width at one day of frames. On first setup (ViewBoxWidth 1) the view width
        /// becomes value/0.39, e.g. 1800/0.39 ≈ 4615; the SacleRevertX step then divides by
        /// TotalWidth/ViewBoxWidth, which keeps that view width but clamps it to the new minimum
        /// and maximum.
        /// </summary>
        public double TotalWidth {
            get
            {
                return totalWidth;
            }
            set
            {
                if (totalWidth != value)
                {
                    var frame = EditeOperate.Instance.FrameRate;
                    if (value > 3600 * 24 * frame)
                    {
                        value = 3600 * 24 * frame;
                    }
                    Set(() => TotalWidth, ref totalWidth, value);
                    if (ViewBoxWidth == 1)
                    {
                        ViewBoxWidth = value / defaultSacleRevertX;
                    }
                    if (SacleRevertX != 0)
                    {
                        ViewBoxWidth = value / SacleRevertX;
                    }
                    RaisePropertyChanged("TotalWidth");
                    RaisePropertyChanged("ViewBoxWidth");
                    RaisePropertyChanged("MaxViewBoxWidth");
                    RaisePropertyChanged("MaxTrackZoom");
                }
            }
        }
        /// <summary>
        /// Frame position of the playhead, rounded to whole frames. pointoffsetatview keeps its
        /// on-screen distance from the left edge of the visible area so zooming can hold it in
        /// place.
        /// </summary>
        public double PointPosition {
            get
            {
                return pointPosition;
            }
            set
            {
                value = Math.Round(value);
                if (pointPosition != value)
                {
                    pointPosition = value;
                    pointoffsetatview = (ViewBoxWidth * PointPosition / TotalWidth) - HorizontalOffset;
                    RaisePropertyChanged("PointPosition");
                }
            }
        }
        public double pointoffsetatview { get; set; }

        double horizontalOffset = 0;
        public double HorizontalOffset {
            get
            {
                return horizontalOffset;
            }
            set
            {
                horizontalOffset = value;
                pointoffsetatview = (ViewBoxWidth * PointPosition / TotalWidth) - HorizontalOffset;
                RaisePropertyChanged("HorizontalOffset");
            }
        }
        /// <summary>
        /// Ratio of track frames to view width, used to turn frames into pixels; it is 1 when the
        /// ratio cannot be computed.
        /// </summary>
        public double SacleRevertX {
            get
            {
                var x = TotalWidth / ViewBoxWidth;
                return double.IsNaN(x) || double.IsInfinity(x) ? 1 : x;
            }
        }
        /// <summary>
        /// Zoom is the base-1.2 logarithm of the view width, e.g. 1800 gives about 41.1; the setter
        /// clamps it between the logs of MinViewBoxWidth and MaxViewBoxWidth.
        /// </summary>
        public double MinTrackZoom { get => Math.Log(MinViewBoxWidth, 1.2); }
        public double MaxTrackZoom { get => Math.Log(MaxViewBoxWidth, 1.2); }
        public double TrackZoom {
            get => Math.Log(ViewBoxWidth, 1.2);
            set {
                value = Math.Max(MinTrackZoom, value);
                value = Math.Min(MaxTrackZoom, value);
                ViewBoxWidth = Math.Pow(1.2, value);
                RaisePropertyChanged("ViewBoxWidth");
            }
        }

        public double MinViewBoxWidth { get; set; } = 1800;
        public double MaxViewBoxWidth {
            get => TotalWidth * 15;
        }
        double defaultSacleRevertX = 0.39;
        double viewBoxWidth = 1;
        /// <summary>
        /// Clamped between 1800 and fifteen times TotalWidth. The scroll offset is recomputed so
        /// the playhead keeps its place on screen: with TotalWidth 1800, playhead frame 900, view
        /// width 4615 and offset 2000 the playhead sits 307.7 into the view, and at width 5538 the
        /// offset becomes about 2461.5.
        /// </summary>
        public double ViewBoxWidth {
            get => viewBoxWidth;
            set
            {
                if (value > MaxViewBoxWidth)
                {
                    value = MaxViewBoxWidth;
                }
                if (value < MinViewBoxWidth)
                {
                    value = MinViewBoxWidth;
                }
                viewBoxWidth = value;
                HorizontalOffset = (ViewBoxWidth * PointPosition / TotalWidth) - pointoffsetatview;
                RaisePropertyChanged("ViewBoxWidth");
                RaisePropertyChanged("SacleRevertX");
                RaisePropertyChanged("TrackZoom");
            }
        }
        #endregion
        /// <summary>
        /// Keeps every language with an entry at these exact times by adding a blank one where none
        /// exists, then saves all languages.
        /// </summary>
        public void UniformAdd(long beginTime, long endTime)
        {
            foreach (var item in TranslateInfos)
            {
                if (!item.SubtitleList.Any(o => o.BeginTime == beginTime && o.EndTime == endTime))
                {
                    SubtitleInfo subtitleInfo = new SubtitleInfo(beginTime, endTime, "")
                    {
                        MaxTrackWidth = TotalWidth
                    };
                    item.SubtitleList.Add(subtitleInfo);
                }
            }
            SubtileHelper.SaveSubtitles(TranslateInfos.ToList(), SourceItem.DescriptionBase.FullPath);
        }
        /// <summary>
        /// Removes every entry with exactly these times from each language and saves all languages;
        /// entries whose times differ even slightly are kept.
        /// </summary>
        public void UniformDelete(long beginTime, long endTime)
        {
            foreach (var item in TranslateInfos)
            {
                var list = item.SubtitleList.Where(o => o.BeginTime == beginTime && o.EndTime == endTime).ToList();
                if (list.Count > 0)
                {
                    list.ForEach(o => item.SubtitleList.Remove(o));
                }
            }
            SubtileHelper.SaveSubtitles(TranslateInfos.ToList(), SourceItem.DescriptionBase.FullPath);
        }
        /// <summary>
        /// startTime holds the old begin and end, endTime the new pair. In each language the
        /// earliest entry matching or overlapping the old range is moved to the new times and its
        /// track values are refreshed, then all languages are saved.
        /// </summary>
        public void UniformAdjust(Tuple<long, long> startTime, Tuple<long, long> endTime)
        {
            foreach (var item in TranslateInfos)
            {
                var subTitleItem = item.SubtitleList.Where(o =>
                                    (o.BeginTime == startTime.Item1 && o.EndTime == startTime.Item2)
                        || (o.BeginTime < startTime.Item2 && o.EndTime > startTime.Item1)
                  || (startTime.Item1 < o.EndTime && startTime.Item2 > o.BeginTime)
                 ).OrderBy(p => p.BeginTime).FirstOrDefault();
                if (subTitleItem != null)
                {
                    subTitleItem.BeginTime = endTime.Item1;
                    subTitleItem.EndTime = endTime.Item2;
                    subTitleItem.RefreshTrackValue();
                }
            }
            SubtileHelper.SaveSubtitles(TranslateInfos.ToList(), SourceItem.DescriptionBase.FullPath);
        }
        /// <summary>
        /// With no source given, the target is aligned to "origin", or to the first language when
        /// there is no "origin"; nothing is aligned while TranslateInfos is empty.
        /// </summary>
        public void AlignTranslateInfo(TranslateInfo targetTranslateInfo, TranslateInfo sourceTranslateInfo = null)
        {
            if (TranslateInfos.Count == 0)
                return;
            if (sourceTranslateInfo == null)
            {
                sourceTranslateInfo = TranslateInfos.FirstOrDefault(o => o.Lang == "origin");
                if (sourceTranslateInfo == null)
                {
                    sourceTranslateInfo = TranslateInfos.FirstOrDefault();
                }
                AlignSubtitles(sourceTranslateInfo, targetTranslateInfo);
            }
        }
        /// <summary>
        /// Makes the target's timing match the source. Each source entry first takes an unmatched
        /// target with identical times, then the first unmatched overlapping one, whose times are
        /// snapped to the source. E.g. source 1000-3000 and 3000-5000 with target 1200-2900 and
        /// 6000-7000: 1200-2900 becomes 1000-3000, 3000-5000 is left for the second pass, and
        /// 6000-7000 ends unmatched.
        /// </summary>
        public void AlignSubtitles(TranslateInfo sourceInfo, TranslateInfo targetInfo)
        {
            List<SubtitleInfo> sourceSubs = sourceInfo.SubtitleList;
            List<SubtitleInfo> targetSubs = targetInfo.SubtitleList;
            targetSubs.ForEach(o => o.HasDeal = false);
            sourceSubs.ForEach(o => o.HasDeal = false);
            foreach (var sourceItem in sourceSubs)
            {
                var targetItem = targetSubs.Where(o => !o.HasDeal).FirstOrDefault(t => t.BeginTime == sourceItem.BeginTime && t.EndTime == sourceItem.EndTime);
                if (targetItem != null)
                {
                    targetItem.HasDeal = true;
                    sourceItem.HasDeal = true;
                    continue;
                }
                else
                {
                    targetItem = targetSubs.Where(o => !o.HasDeal).FirstOrDefault(t => !(t.BeginTime >= sourceItem.EndTime || t.EndTime <= sourceItem.BeginTime)
                                    || (sourceItem.BeginTime < t.EndTime && sourceItem.EndTime > t.BeginTime));
                    if (targetItem != null)
                    {
                        sourceItem.HasDeal = true;
                        targetItem.BeginTime = sourceItem.BeginTime;
                        targetItem.EndTime = sourceItem.EndTime;
                        targetItem.HasDeal = true;
                        targetItem.RefreshTrackValue();
                        continue;
                    }
                }
            }
            // Source entries still unmatched take an unmatched target with the same
            // OriginalSETime, or else get a new blank target with their times; in the example
            // 3000-5000 gets a blank entry.
            var remainItems = sourceSubs.Where(o => !o.HasDeal).ToList();
            foreach (var sourceItem in remainItems)
            {
                var targetItem = targetSubs.Where(o => !o.HasDeal).FirstOrDefault(t => t.OriginalSETime == sourceItem.OriginalSETime);
                if (targetItem != null)
                {
                    sourceItem.HasDeal = true;
                    targetItem.BeginTime = sourceItem.BeginTime;
                    targetItem.EndTime = sourceItem.EndTime;
                    targetItem.HasDeal = true;
                    targetItem.RefreshTrackValue();
                    continue;
                }
                else
                {
                    var newSubInfo = new SubtitleInfo(sourceItem.BeginTime, sourceItem.EndTime, "");
                    newSubInfo.MaxTrackWidth = sourceItem.MaxTrackWidth;
                    newSubInfo.HasDeal = true;
                    targetSubs.Add(newSubInfo);
                }
            }
            // Target entries matched by no source entry, like 6000-7000 in the example, are
            // removed, so the target ends with the source's timing.
            targetSubs.RemoveAll(o => !o.HasDeal);
            targetInfo.SubtitleList = targetSubs;
            SubtileHelper.SaveSubtitles(TranslateInfos.ToList(), SourceItem.DescriptionBase.FullPath);
        }
        /// <summary>
        /// type 0 saves the shown language and, when paired, its other language; 1 saves only the
        /// shown one and 2 only the paired one.
        /// </summary>
        public void SaveCurrentSubtitles(int type = 0)
        {
            if (CurrentTranslate != null)
            {
                if (type == 0 || type == 1)
                {
                    SubtileHelper.SaveSubtitles(CurrentTranslate, SourceItem.DescriptionBase.FullPath);
                }
                if (CurrentTranslate.IsDouble && CurrentTranslate.OtherLang != "" && (type == 0 || type == 2))
                {
                    var otherInfo = TranslateInfos.FirstOrDefault(o => o.Lang == CurrentTranslate.OtherLang);
                    if (otherInfo != null)
                    {
                        SubtileHelper.SaveSubtitles(otherInfo, SourceItem.DescriptionBase.FullPath);
                    }
                }
            }
        }
    }
}
