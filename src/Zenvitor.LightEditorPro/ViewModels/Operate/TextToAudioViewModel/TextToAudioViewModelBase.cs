/*
 * Runs a text-to-speech screen. Typed, uploaded, AI-written, sample and translated text all land
 * in InputText, whose setter starts a debounced language detection that reloads the language lists
 * and, through SelectedTextLangItem, the sound types. ConvertCommand checks login, points and free
 * trials through Convertlimit and ExecuteSpeechProcessAsync, then asks the subclass's
 * GetSpeechResult for audio. It then downloads and imports the audio for preview, or shows
 * prohibited-word, points-lack or failure dialogs. Three cancellation token sources plus the
 * isManualInput and IsGifEnabled flags keep these flows apart, and ResetData cancels them all.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using GalaSoft.MvvmLight.Command;
using Microsoft.Win32;
using Zenvitor.Media.Editing;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Extensions;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.WPS;
using RecCloud.WebServer;
using RecCloud.WebServer.Helper;
using System.Windows.Threading;
using RecCloud.WebServer.Exceptions;
using System.Threading;
using RecCloud.WebServer.Model.AITextToVoice;
using RecCloud.CustomControl.Dialogs;
using Zenvitor.Infrastructure.Extension;
using Microsoft.WindowsAPICodePack.Dialogs;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.SubtitleEdit;
using Zenvitor.CommUtilities.Services.RecCloud;

namespace Zenvitor.LightEditorPro.ViewModels.Operate.TextToAudioViewModel
{
    /// <summary>
    /// Subclasses provide Type, which picks the analytics mode (0 reports "single", anything else
    /// "multi"), the equity record IsConvertSkip reads and the upload length limit. They also
    /// provide the GetSpeechResult that performs the conversion.
    /// </summary>
    internal abstract class TextToAudioViewModelBase : VideoOperateViewModel
    {
        /// <summary>
        /// Shared cursor into the server's sample sequence. RandomStoryCommand and RandomBtnCommand
        /// both send it and both store the index that comes back, so one command's request moves
        /// the other's position too.
        /// </summary>
        private int CurrentIndex = 0;
        /// <summary>
        /// Client for every remote call in this class. ResetData replaces it with a fresh instance,
        /// which has none of the old instance's handlers attached.
        /// </summary>
        protected RecCloud.WebServer.AITextToAudioProcess AITextToAudioProcess;
        /// <summary>
        /// Static, so the last point total read by Convertlimit is shared by every instance of this
        /// view model.
        /// </summary>
        private static long convertlimitTimes;
        
        private MessageDialogViewModel functionSwitchVM;
        /// <summary>
        /// Language whose sound types were last requested. UpdateSoundTypesAsync returns at once
        /// when asked for this same value again.
        /// </summary>
        private string currentVoiceLang = string.Empty;
        private int isTry;
        private int isused;
        /// <summary>
        /// Created on the first PLay and reused for voice auditions. It is separate from the
        /// preview player reached through PlayerVM.
        /// </summary>
        public MediaPlayer mediaPlayer;
        private string searchText;
        private Visibility specifiedVisibility = Visibility.Collapsed;
        private bool isSpecifiedPopup = false;

        private bool isPopupOpen = false;

        private bool isPopuStaysOpen = false;

        /// <summary>
        /// False while the AI writer streams text into InputText. In that state the setter leaves
        /// TranslateIsEnabled alone and InputTextChangedAsync skips detection. IsGifEnabled also
        /// sets this flag to the inverse of its own value.
        /// </summary>
        protected bool isManualInput = true;

        public ICollectionView textLangsTagsView;
        public ICollectionView translationTextLangsTagsView;

        /// <summary>
        /// Quiet period after the last edit before detection runs. Edits at 0, 300 and 700 ms each
        /// cancel the pending wait, so only one request goes out, at about 1700 ms.
        /// </summary>
        private readonly TimeSpan debounceDelay = TimeSpan.FromMilliseconds(1000);
        /// <summary>
        /// Each source is cancelled, disposed and replaced when its operation restarts, and
        /// ResetData cancels all three. debounceCts serves detection, speechCancellationTokenSource
        /// serves conversion and helpWriteCancelTokenSource serves the AI writer.
        /// </summary>
        private CancellationTokenSource debounceCts;
        protected CancellationTokenSource speechCancellationTokenSource;
        private CancellationTokenSource helpWriteCancelTokenSource;
        private Zenvitor.Media.Editing.Model.TrackItem sourceItem;
        /// <summary>
        /// Exists only while a warning is showing; its tick handler sets it back to null.
        /// </summary>
        private DispatcherTimer tipTimer;

        //文本转音频相关
        private string limitedTip;
        private Visibility isTipVisibility = Visibility.Collapsed;
        /// <summary>
        /// Both fields start as the app UI language code. Detection later overwrites
        /// DetectionCurrentLanguage, and UpdateSoundTypesAsync overwrites SelectedCurrentLanguage.
        /// </summary>
        private string detectionCurrentLanguage = Lang.GetLangCode(AppSettings.Language);
        private string selectedCurrentLanguage = Lang.GetLangCode(AppSettings.Language);
        private bool translateIsEnabled;
        private string inputText = string.Empty;
        private bool isStartConversionEnabled;
        private bool isGifEnabled = false;
        private string detectionLangText = "";

        //源语言
        private ObservableCollection<LanguageItem> languageItems;
        

        //后台缓存所有的语言列表不变
        private List<LanguageItem> cacheLanguageList;
        //源语言
        private ObservableCollection<string> languageTags;
        private string translationSearchText;
        /// <summary>
        /// -1 means no item is selected.
        /// </summary>
        private int selectedLanguageItemIndex = -1;

        private List<string> languageNames;

        //源语言
        private ObservableCollection<LanguageItem> textLangsTags;

        //声音类型
        private List<string> soundtypeItems;

        //声音详情
        private ObservableCollection<VoicesItem> voicesItems;

        private string helpWriteText;
        private bool generatedIsEnabled;
        private bool isHelpMeWritePopup;

        private bool isTranslationPopup;

        private string translationSelectedLanguageItem;
        private int selectedTextLangItemIndex = -1;
        private LanguageItem selectedTextLangItem;
        private bool isSelectedLanguageEnabled;
        private string outputPath;
        private string titleName;

        //添加背景音乐
        private ObservableCollection<BackgroundMusic> backgroundMusicItems;
        private BackgroundMusic selectedBackgroundMusicItem;
        private int conversionPogress;
        private Visibility isPogressVisibility = Visibility.Collapsed;
        private Visibility isPlayerVisibility = Visibility.Collapsed;
        
        
        
        

        /// <summary>
        /// Points a conversion would cost, taken from CalculateDeductionPoints and shown in the
        /// trial dialog.
        /// </summary>
        private int granulating;
        private Visibility isVisibilityFreeTip = Visibility.Collapsed;
        /// <summary>
        /// These tips start with the placeholder filled with 1; RefreshFreeTip later replaces them
        /// with the price.
        /// </summary>
        private string startConversionBtnTip = string.Format(LangEx.Get("StartConversionBtnTip3"), 1);
        private string conversionBtnTip = string.Format(LangEx.Get("StartConversionBtnTip3"), 1);
        private Visibility isVisibilityFreeTip2 = Visibility.Collapsed;
        private string startConversionBtnTip2 = string.Format(LangEx.Get("StartConversionBtnTip3"), 1);
        /// <summary>
        /// Created up front so Clear and Add work before any conversion has produced a list.
        /// </summary>
        private ObservableCollection<string> prohibitedWords = new ObservableCollection<string>();
        private bool hasExactMatches;
        private bool showFullProhibitedList;
        private RelayCommand searchLangCommand = null;
        private RelayCommand translationSearchLangCommand = null;
        private RelayCommand<VoicesItem> listeningItemPlayCommand = null;
        private RelayCommand randomStoryCommand = null;
        private RelayCommand randomBtnCommand = null;
        
        private RelayCommand translationCommand = null;
        private RelayCommand helpWriteGeneratedCommand = null;
        private RelayCommand uploadTxtCommand = null;
        private RelayCommand downloadCommand = null;
        private RelayCommand uploadBackgroundMusicCommand = null;
        private int wordLimit;
        private AsyncRelayCommand convertCommand = null;
        private RelayCommand<AITextToVoiceRichTextBox> findNextInvalidTextCommand = null;
        
        /// <summary>
        /// equity holds the free-trial record for Type. equity2 is loaded only when Type is 1,
        /// using the record requested with type 2.
        /// </summary>
        protected EquityData equity; //数据  
        protected EquityData equity2; //数据

        public abstract int Type { get; }

        /// <summary>
        /// Neither load below is awaited, so the constructor returns before LanguageItems, the
        /// sound types and BackgroundMusicItems are filled.
        /// </summary>
        protected TextToAudioViewModelBase()
        {
            Id = "text-to-speech";
            AITextToAudioProcess = new AITextToAudioProcess(Id,Passport.Instance.ApiToken);
            
            LoadAndUpdateLanguageAsync(DetectionCurrentLanguage);
            BackgroundMusicData();
        }

       
        public void RefreshApiToken()
        {
            // Passes the current passport token to the existing process object instead of
            // recreating it, so any attached handlers stay in place.
            AITextToAudioProcess.RefreshToken(Passport.Instance.ApiToken);
        }

        private void AITextToAudioProcess_OnCharacterReceived(string s)
        {
            // Runs once per streamed chunk from the AI writer and appends it on the UI thread
            // through Dispatcher.Invoke. Only null or empty chunks are skipped; a chunk of spaces
            // is still appended.
            Application.Current.Dispatcher.Invoke(() =>
            {
                // 只有当 s 包含非空格字符时，才串联到字符串
                if (!string.IsNullOrEmpty(s))
                {
                    // Each append goes through the InputText setter. Because isManualInput is
                    // false while streaming, no detection request starts per chunk.
                    InputText += s;
                }
            });
        }

        //文本转有声视频内容截取
        public string TrialCutText { get; set; }

        public string SearchText
        {
            // Every change reruns SearchLangCommand, so the source-language list is refiltered as
            // the user types.
            get { return searchText; }
            set
            {
                Set(ref searchText, value);
                SearchLangCommand.Execute(null);
            }
        }

        public Visibility SpecifiedVisibility
        {
            get { return specifiedVisibility; }
            set
            {
                Set(ref specifiedVisibility, value);
            }
        }



        

        public bool IsSpecifiedPopup
        {
            get { return isSpecifiedPopup; }
            set { Set(ref isSpecifiedPopup, value); }
        }

        public bool IsPopupOpen
        {
            get { return isPopupOpen; }
            set { 
                Set(ref isPopupOpen, value);
                // Only opening the popup is reported to analytics; closing it sends nothing.
                if (value)
                {
                    Dictionary<string, string> dic = new Dictionary<string, string>
                    {
                        { "mode", Type == 0 ? "single": "multi"},
                        { "event_name", "button_click" },
                        { "button_name", "click_bgm_setting" },
                        { "page_name", $"{Id}" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                }
            }
        }

        public bool IsPopuStaysOpen
        {
            // Held true by UploadBackgroundMusicCommand while its file dialog is open.
            get { return isPopuStaysOpen; }
            set { Set(ref isPopuStaysOpen, value); }
        }



        public override bool IsAnonymous => true;

        public override bool DoCheckHash => false;

        /// <summary>
        /// Any non-empty text, even whitespace, counts as work that switching away would cancel.
        /// </summary>
        public override bool NeedCancel => !string.IsNullOrEmpty(InputText);

        public TrackItem SourceItem
        {
            get { return sourceItem; }
            set { Set(ref sourceItem, value); }
        }

        public string LimitedTip
        {
            get { return limitedTip; }
            set { Set(ref limitedTip, value); }
        }

        public Visibility IsTipVisibility
        {
            get { return isTipVisibility; }
            set { Set(ref isTipVisibility, value); }
        }

       

        public bool TranslateIsEnabled
        {
            get { return translateIsEnabled; }
            set { Set(ref translateIsEnabled, value); }
        }

        public bool IsStartConversionEnabled
        {
            get { return isStartConversionEnabled; }
            set { Set(ref isStartConversionEnabled, value); }
        }

        public string DetectionCurrentLanguage
        {
            get { return detectionCurrentLanguage; }
            set { Set(ref detectionCurrentLanguage, value); }
        }

        public string SelectedCurrentLanguage
        {
            get { return selectedCurrentLanguage; }
            set { Set(ref selectedCurrentLanguage, value); }
        }

        public ObservableCollection<LanguageItem> LanguageItems
        {
            get { return languageItems; }
            set { Set(ref languageItems, value); }
        }

        /// <summary>
        /// Full list from the last language fetch. LanguageItems holds the same items minus the one
        /// whose language_name equals the detected language.
        /// </summary>
        public List<LanguageItem> CacheLanguageList
        {
            get { return cacheLanguageList; }
            set { Set(ref cacheLanguageList, value); }
        }


        /// <summary>
        /// Tags of LanguageItems, offered as translation targets. LoadAndUpdateLanguageAsync
        /// rebuilds this only when InputText is non-empty at load time.
        /// </summary>
        public ObservableCollection<string> LanguageTags
        {
            get { return languageTags; }
            set { Set(ref languageTags, value); }
        }

        public string TranslationSearchText
        {
            get { return translationSearchText; }
            set
            {
                Set(ref translationSearchText, value);
                TranslationSearchLangCommand.Execute(null);
            }
        }


        public List<string> LanguageNames
        {
            get { return languageNames; }
            set { Set(ref languageNames, value); }
        }

       
        public ObservableCollection<LanguageItem> TextLangsTags
        {
            // Holds CacheLanguageList with a synthetic AI recognition item inserted at index 0.
            get { return textLangsTags; }
            set
            {
                Set(ref textLangsTags, value);
            }
        }

        public List<string> SoundTypeItems
        {
            get { return soundtypeItems; }
            set { 
                Set(ref soundtypeItems, value);
            }
        }

        public ObservableCollection<VoicesItem> VoicesItems
        {
            get { return voicesItems; }
            set { Set(ref voicesItems, value); }
        }

        public string InputText
        {
            get { return inputText; }
            set
            {
                // The order below matters. Translate availability follows the text only for manual
                // input, empty text hides the language picker, and detection starts before the
                // conversion button and the subclass hook are updated.
                Set(ref inputText, value);
                if (isManualInput)
                {
                    TranslateIsEnabled = !string.IsNullOrEmpty(value);
                }

                if (string.IsNullOrEmpty(value))
                {
                    SpecifiedVisibility = Visibility.Collapsed;
                }
                // Not awaited. Detection completes after the setter returns, and a newer
                // assignment cancels it through debounceCts.
                InputTextChangedAsync().ConfigureAwait(false);

                IsStartConversionEnabled = !string.IsNullOrEmpty(value);
                // Subclass hook; the base version re-evaluates the free-trial tip against the new
                // text length.
                InputTextChanged();
            }
        }





        public string HelpWriteText
        {
            get { return helpWriteText; }
            set
            {
                // Set returns false when the value is unchanged, so GeneratedIsEnabled is
                // recomputed only on real changes.
                if (Set(ref helpWriteText, value))
                {
                    GeneratedIsEnabled = !string.IsNullOrEmpty(value);// 当HelpWriteText变化时，更新GeneratedIsEnabled的状态
                }
            }
        }

        public bool GeneratedIsEnabled
        {
            get { return generatedIsEnabled; }
            set { Set(ref generatedIsEnabled, value); }
        }


        public bool IsHelpMeWritePopup
        {
            get { return isHelpMeWritePopup; }
            set { Set(ref isHelpMeWritePopup, value); }
        }

        public bool IsTranslationPopup
        {
            get { return isTranslationPopup; }
            set
            {
                Set(ref isTranslationPopup, value);
                // Closing clears the search, which reruns TranslationSearchLangCommand, so the
                // target list opens unfiltered next time.
                if (!value)
                {
                    TranslationSearchText = "";
                }
            }
        }

        public bool IsGifEnabled
        {
            get { return isGifEnabled; }
            set
            {
                Set(ref isGifEnabled, value);
                // Busy means AI text is being produced, so manual input and translation are turned
                // off; clearing the flag turns both back on.
                TranslateIsEnabled = isManualInput = !value;
                // Conversion needs both non-empty text and an idle state.
                IsStartConversionEnabled = !string.IsNullOrEmpty(InputText) && !value;
            }
        }

        


        #region 选择语言

        public string DetectionLangText
        {
            get { return detectionLangText; }
            set { Set(ref detectionLangText, value); }
        }


        public int SelectedLanguageItemIndex
        {
            get { return selectedLanguageItemIndex; }
            set
            {
                // Only a real change refreshes the translate button state.
                if (Set(ref selectedLanguageItemIndex, value))
                {
                    UpdateSelectedLanguageButtonState();
                }
            }
        }


        public string TranslationSelectedLanguageItem
        {
            get { return translationSelectedLanguageItem; }
            set
            {
                Set(ref translationSelectedLanguageItem, value);
                // IsSelectedLanguageEnabled follows whether any target tag is chosen.
                UpdateSelectedLanguageButtonState();
            }
        }

        public int SelectedTextLangItemIndex
        {
            get { return selectedTextLangItemIndex; }
            set
            {
                Set(ref selectedTextLangItemIndex, value);
                // An index outside TextLangsTags, such as -1 when the list drops its selection,
                // leaves SelectedTextLangItem unchanged.
                if (value >= 0 && value < TextLangsTags.Count)
                {
                    var item = TextLangsTags[value];
                    SelectedTextLangItem = item;
                }
            }
        }

        public LanguageItem SelectedTextLangItem
        {
            get { return selectedTextLangItem; }
            set
            {
                Set(ref selectedTextLangItem, value);
                //刷新支持的发声类型
                if (value != null)
                {
                    // The AI recognition item stands for the detected language. Sound types follow
                    // detection, and the label shows that language's tag in parentheses, or
                    // nothing if CacheLanguageList has no item with that language_name.
                    if (value.IsAIRecognition)
                    {
                        var item = CacheLanguageList.FirstOrDefault(l => l.language_name.Equals(DetectionCurrentLanguage));
                        DetectionLangText = item != null ? $"({item.language_tag})" : string.Empty;
                        UpdateSoundTypesAsync(DetectionCurrentLanguage);
                    }
                    else
                    {
                        DetectionLangText = string.Empty;
                        // A concrete choice uses the item's own language_name; neither
                        // UpdateSoundTypesAsync call is awaited here.
                        UpdateSoundTypesAsync(value.language_name);
                    }
                }

            }
        }

        public bool IsSelectedLanguageEnabled
        {
            get { return isSelectedLanguageEnabled; }
            set { Set(ref isSelectedLanguageEnabled, value); }
        }

        public string OutputPath
        {
            get { return outputPath; }
            set { Set(ref outputPath, value); }
        }


        public string TitleName
        {
            get { return titleName; }
            set { Set(ref titleName, value); }
        }

        public ObservableCollection<BackgroundMusic> BackgroundMusicItems
        {
            get { return backgroundMusicItems; }
            set { Set(ref backgroundMusicItems, value); }
        }

        public BackgroundMusic SelectedBackgroundMusicItem
        {
            get { return selectedBackgroundMusicItem; }
            set
            {
                Set(ref selectedBackgroundMusicItem, value);
                // Runs on every assignment, including both steps of the reselection in
                // OnBackgroundMusicSelected.
                OnBackMusicChanged();
                
            }
        }




        public Visibility IsPogressVisibility
        {
            get { return isPogressVisibility; }
            set { Set(ref isPogressVisibility, value); }
        }


        public int ConversionPogress
        {
            get { return conversionPogress; }
            set { Set(ref conversionPogress, value); }
        }

        public Visibility IsPlayerVisibility
        {
            get { return isPlayerVisibility; }
            set { Set(ref isPlayerVisibility, value); }
        }

        #endregion

        public Visibility IsVisibilityFreeTip
        {
            get { return isVisibilityFreeTip; }
            set { Set(ref isVisibilityFreeTip, value); }
        }

        public string StartConversionBtnTip
        {
            get { return startConversionBtnTip; }
            set { Set(ref startConversionBtnTip, value); }
        }

        public string ConversionBtnTip
        {
            get { return conversionBtnTip; }
            set { Set(ref conversionBtnTip, value); }
        }

        public Visibility IsVisibilityFreeTip2
        {
            get { return isVisibilityFreeTip2; }
            set { Set(ref isVisibilityFreeTip2, value); }
        }

        public string StartConversionBtnTip2
        {
            get { return startConversionBtnTip2; }
            set { Set(ref startConversionBtnTip2, value); }
        }

        // 是否仍有免费试用次数
        public bool IsConvertSkip
        {
            // True while free uses remain: with limit 3 and used 1, 3 − 1 = 2 > 0. Any Type other
            // than 0 or 1 returns false. The record read must already have been loaded by
            // RefreshFreeTip.
            get
            {
                bool skip = false;
                if (Type == 0)
                {
                    skip = equity.equity.limit - equity.equity.used > 0;
                }
                else if (Type == 1)
                {
                    // Type 1 is handled by casting to MultiTextToAudioViewModel, whose tone page
                    // visibility decides which equity record applies.
                    var multiViewModel = this as MultiTextToAudioViewModel;
                    if (multiViewModel.MultiplayerTonePage == Visibility.Visible)
                    {
                        skip = equity2.equity.limit - equity2.equity.used > 0;
                    }
                    else
                    {
                        skip = equity.equity.limit - equity.equity.used > 0;
                    }
                }
                return skip;
            }
        }

        public int Granulating
        {
            get { return granulating; }
            set { Set(ref granulating, value); }
        }

        public ObservableCollection<string> ProhibitedWords
        {
            get { return prohibitedWords; }
            set { Set(ref prohibitedWords, value); }
        }

        public bool HasExactMatches
        {
            get { return hasExactMatches; }
            set { Set(ref hasExactMatches, value); }
        }

        public bool ShowFullProhibitedList
        {
            get { return showFullProhibitedList; }
            set { Set(ref showFullProhibitedList, value); }
        }


        // 声明 RelayCommand 实例
        public RelayCommand SearchLangCommand
        {
            // Built once on first access and cached in the field.
            get
            {
                return searchLangCommand ?? (searchLangCommand = new RelayCommand(() =>
                {
                    var item = SelectedTextLangItem;
                    // The default view is shared by every binding to TextLangsTags. It is fetched
                    // again on each run because LoadAndUpdateLanguageAsync may have replaced the
                    // collection.
                    textLangsTagsView = CollectionViewSource.GetDefaultView(TextLangsTags);
                    textLangsTagsView.Filter = FilterLanguageTags;
                    // Both branches assign the same item. The assignment reruns the
                    // SelectedTextLangItem setter, which refreshes DetectionLangText and the sound
                    // types.
                    if (item != null && TextLangsTags.Contains(item))
                    {
                        SelectedTextLangItem = item;
                    }
                    else
                    {
                        SelectedTextLangItem = item;
                    }
                }));
            }
        }

        // 过滤器方法
        private bool FilterLanguageTags(object item)
        {
            // Keeps every item when the trimmed search is empty. Otherwise an item is kept when
            // the search is a case-insensitive substring of its tag or its name, so " eng " keeps
            // an item tagged "English".
            if (!(item is LanguageItem languageItem))
                return false;

            // 统一使用 Trim + OrdinalIgnoreCase
            string searchTerm = SearchText?.Trim() ?? string.Empty;
            if (string.IsNullOrEmpty(searchTerm))
                return true;

            return languageItem.language_tag.Contains(searchTerm, StringComparison.OrdinalIgnoreCase) ||
                   languageItem.language_name.Contains(searchTerm, StringComparison.OrdinalIgnoreCase);
        }

        public RelayCommand TranslationSearchLangCommand
        {
            get
            {
                return translationSearchLangCommand ?? (translationSearchLangCommand = new RelayCommand(() =>
                {
                    var item = TranslationSelectedLanguageItem;
                    translationTextLangsTagsView = CollectionViewSource.GetDefaultView(LanguageTags);
                    translationTextLangsTagsView.Filter = FilterTranslationLanguageTags;
                    if (item != null && LanguageTags.Contains(item))
                    {
                        TranslationSelectedLanguageItem = item;
                    }
                    else
                    {
                        TranslationSelectedLanguageItem = item;
                    }
                }));
            }
        }

        // 过滤器方法

        private bool FilterTranslationLanguageTags(object item)
        {
            // Same rule as FilterLanguageTags, except that the items here are bare tag strings.
            if (!(item is string languageTag))
                return false;

            string searchTerm = TranslationSearchText?.Trim() ?? string.Empty;
            if (string.IsNullOrEmpty(searchTerm))
                return true;

            return languageTag.Contains(searchTerm, StringComparison.OrdinalIgnoreCase);
        }
       

        public RelayCommand<VoicesItem> ListeningItemPlayCommand
        {
            get
            {
                // Reports the click, then reads the item's ItemAuditionIsPlay as the requested
                // state. True starts this item's clip; false stops the shared player.
                return listeningItemPlayCommand ?? new RelayCommand<VoicesItem>(async item =>
                {
                    Dictionary<string, string> dic = new Dictionary<string, string>
                    {
                        { "mode", Type == 0 ? "single": "multi"},
                        { "event_name", "button_click" },
                        { "button_name", "click_listen_voice" },
                        { "page_name", $"{Id}" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                    if (item == null)
                        return;

                    if (item.ItemAuditionIsPlay)
                    {
                        // Clearing every flag first leaves only one item marked as playing.
                        foreach (var voice in VoicesItems)
                        {
                            // 重置其他项的播放状态，以防它们是播放中的状态
                            voice.ItemAuditionIsPlay = false;
                        }
                        BeforeListenItem(item);
                        item.ItemAuditionIsPlay = true;
                        try
                        {
                            this.PLay(item.url);
                            // When the clip ends, this item's flag goes back to false.
                            this.mediaPlayer.MediaEnded += (s, e) =>
                            {
                                item.ItemAuditionIsPlay = false;
                            };
                        }
                        catch (Exception ex)
                        {
                            Console.WriteLine("无法播放音频: " + ex.ToString());
                        }
                    }
                    else
                    {
                        // 停止正在播放的音频
                        this.Stop();
                        item.ItemAuditionIsPlay = false;
                    }
                });
            }
        }

        public RelayCommand RandomStoryCommand
        {
            get
            {
                return randomStoryCommand ?? new RelayCommand(async () =>
                {
                    Dictionary<string, string> dic = new Dictionary<string, string>
                    {
                        { "mode", Type == 0 ? "single": "multi"},
                        { "event_name", "button_click" },
                        { "button_name", "click_sample" },
                        { "page_name", $"{Id}" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                    // Blocked while the AI writer streams or a translation runs; the user only
                    // sees the two-second warning.
                    if (!isManualInput || IsGifEnabled)
                    {
                        WarningPrompt(LangEx.Get("RetryWarning"));
                        return;
                    }
                    IsTipVisibility = Visibility.Collapsed;
                    try
                    {
                        // Sends the shared index and keeps the index returned, so the next sample
                        // request continues from there.
                        var randomStory = await AITextToAudioProcess.GetRandomStoryAsync(Lang.GetLangCode(AppSettings.Language), CurrentIndex,Type);
                        // Assigned while isManualInput is true, so the sample goes through
                        // language detection.
                        InputText = randomStory.story; // 更新输入文本
                        CurrentIndex = randomStory.index;
                    }
                    catch (Exception ex)
                    {
                        // Server errors carry analytics data in ex.Data; other failures are only
                        // logged.
                        if (ex is WebServerException)
                        {
                            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                        }
                        log.Error("Error fetching random story: " + ex.Message);
                    }
                    
                });
            }
        }

        public RelayCommand RandomBtnCommand
        {
            get
            {
                return randomBtnCommand ?? (randomBtnCommand = new RelayCommand(async () =>
                {
                    Dictionary<string, string> dic = new Dictionary<string, string>
                    {
                        { "mode", Type == 0 ? "single": "multi"},
                        { "event_name", "button_click" },
                        { "button_name", "click_AI_prompt" },
                        { "page_name", $"{Id}" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                    if (IsGifEnabled)
                    {
                        WarningPrompt(LangEx.Get("RetryWarning"));
                        return;
                    }
                    IsTipVisibility = Visibility.Collapsed;
                    try
                    {
                        var randomWords = await AITextToAudioProcess.GetRandomWordsAsync(Lang.GetLangCode(AppSettings.Language), CurrentIndex,Type);
                        // The keyword becomes the writer prompt, and HelpWriteText's setter then
                        // enables the generate button.
                        HelpWriteText = randomWords.keyword;
                        CurrentIndex = randomWords.index;
                    }
                    catch (Exception ex)
                    {
                        if (ex is WebServerException)
                        {
                            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                        }
                    }


                }));
            }
        }




        #region 翻译功能

        public RelayCommand TranslationCommand
        {
            get
            {
                return translationCommand ?? (translationCommand = new RelayCommand(async () =>
                {
                    // The selection is a tag, but the API takes the matching language_name from
                    // LanguageItems. That name is null when no item has the tag.
                    if (TranslationSelectedLanguageItem == null) return;

                    var selectedLanguageName = LanguageItems.FirstOrDefault(item => item.language_tag == TranslationSelectedLanguageItem)?.language_name;
                    Dictionary<string, string> dic = new Dictionary<string, string>
                    {
                        { "mode", Type == 0 ? "single": "multi"},
                        { "event_name", "button_click" },
                        { "button_name", "click_start_trans" },
                        { "trans_lang", selectedLanguageName },
                        { "page_name", $"{Id}" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);

                    try
                    {
                        // The popup is closed and a 500 ms pause passes before the busy state
                        // starts.
                        IsTranslationPopup = false;
                        await Task.Delay(500);
                        IsGifEnabled = true;
                        // No skip function is passed, so free trials never waive the points check
                        // for translation. A result of 0 ends the command.
                        int point = await Convertlimit();
                        if (point == 0)
                        {
                            IsGifEnabled = false;
                            return;
                        }
                        IsTipVisibility = Visibility.Collapsed;
                        DateTime datetime = DateTime.Now;
                        var result = await AITextToAudioProcess.ExecuteTranslationProcess(InputText, selectedLanguageName);
                        // Status 19105 brings up the points-lack dialog. Choosing Buy runs the
                        // purchase and then refreshes account info.
                        if (result.status == 19105)
                        {
                            IsGifEnabled = false;
                            if (MessageDialogHelper.ShowCancel(
                                LangEx.Get("Tips"),
                                LangEx.Get("PointsLackTip") + "\n" + string.Format(LangEx.Get("RemainingPoints"), VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus),
                                LangEx.Get("Buy"),
                                () => VipInfo.DoPurchase("AI")
                                ))
                            {
                                await VipInfo.RefreshActiveInfo();
                            }

                            return;
                        }

                        // Only state 1 changes anything, and an empty translation keeps the
                        // original text. The duration reported is seconds from request to reply.
                        if (result.data != null && result.data.state == 1)
                        {
                            double duration = (DateTime.Now - datetime).TotalSeconds;
                            var translatedContent = result.data.content;
                            IsGifEnabled = false;

                            if (!string.IsNullOrEmpty(translatedContent))
                            {
                                InputText = translatedContent;
                            }

                            Dictionary<string, string> dictrans = new Dictionary<string, string>
                            {
                                { "mode", Type == 0 ? "single": "multi"},
                                { "event_name", "edit_result" },
                                { "edit_result", "result" },
                                { "result", "success" },
                                { "func_name", "text-to-speech_trans_result" },
                                { "trans_lang", selectedLanguageName},
                                { "completeDuration", duration.ToString() }
                            };
                            BehaviorStatistics.RealTimeSetDataNew(dictrans);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (ex is WebServerException exception)
                        {
                            BehaviorStatistics.RealTimeSetDataNew(exception.Data);
                        }
                        IsGifEnabled = false;
                        log.Error("An exception occurred during translation: " + ex.Message);
                        Dictionary<string, string> dicdata = new Dictionary<string, string>
                        {
                            { "event_name", "edit_result" },
                            { "result", "fail" },
                            { "mode", Type == 0 ? "single": "multi"},
                            { "func_name", "text-to-speech_trans_result" },
                            { "reason", ex.Message }
                        };
                        BehaviorStatistics.RealTimeSetDataNew(dicdata);
                    }
                    finally
                    {
                        // Clears the busy state on every path, including the early returns above.
                        IsGifEnabled = false;
                    }
                }));
            }
        }

        #endregion
        public RelayCommand HelpWriteGeneratedCommand
        {
            get
            {
                return helpWriteGeneratedCommand ?? (helpWriteGeneratedCommand = new RelayCommand(async () =>
                {
                    Dictionary<string, string> dic = new Dictionary<string, string>
                    {
                        { "mode", Type == 0 ? "single": "multi"},
                        { "event_name", "button_click" },
                        { "button_name", "click_AI_generate" },
                        { "page_name", $"{Id}" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                    // A user who is not logged in is asked to log in first. If that does not end
                    // in a login, the logged-in block below is skipped and the command does
                    // nothing more.
                    if (!VipInfo.IsLogin)
                    {
                        var result1 = await VipInfo.ShowActiveLimited(LangEx.Get("PleaseOpenVipToOutput"));
                        if (result1)
                        {
                            await VipInfo.RefreshActiveInfo();
                        }
                    }

                    if (IsGifEnabled)
                    {
                        WarningPrompt(LangEx.Get("RetryWarning"));
                        return;
                    }

                    if (VipInfo.IsLogin)
                    {
                        // 防止用户在检查限制过程中再次点击生成按钮
                        IsHelpMeWritePopup = false;
                        // Streaming mode is switched on before the text is cleared, so the empty
                        // assignment starts no detection and leaves translation off.
                        isManualInput = false;
                        InputText = "";
                        TranslateIsEnabled = false;
                        IsTipVisibility = Visibility.Collapsed;


                        // 取消之前的任务（如果有）
                        if (helpWriteCancelTokenSource != null)
                        {
                            // A writer request still running is cancelled so its stream cannot mix
                            // with the new one.
                            helpWriteCancelTokenSource.Cancel();
                            helpWriteCancelTokenSource.Dispose();
                            helpWriteCancelTokenSource = null;
                        }

                        // 创建新的 CancellationTokenSource
                        helpWriteCancelTokenSource = new CancellationTokenSource();
                        var token = helpWriteCancelTokenSource.Token;
                        try
                        {
                            
                            // Removing before adding keeps exactly one handler attached, however
                            // often the command runs.
                            AITextToAudioProcess.OnCharacterReceived -= AITextToAudioProcess_OnCharacterReceived;
                            AITextToAudioProcess.OnCharacterReceived += AITextToAudioProcess_OnCharacterReceived;
                            var langCode = Lang.GetLangCode(AppSettings.Language);
                            // Sound types for the app language are requested before and after the
                            // call. Each request is skipped when currentVoiceLang already holds
                            // that code.
                            UpdateSoundTypesAsync(langCode);

                            // 调用 AI 接口
                            var result = await AITextToAudioProcess.HelpWriteRequest(HelpWriteText, langCode, Type, token);
                            UpdateSoundTypesAsync(langCode);
                            if (!string.IsNullOrEmpty(result.Answer?.text))
                            {
                                // 更新 inputText 显示返回的 text
                                isManualInput = true;
                                // The handler is detached before the final text replaces the
                                // streamed text. This assignment happens with isManualInput true,
                                // so detection runs on the finished answer.
                                AITextToAudioProcess.OnCharacterReceived -= AITextToAudioProcess_OnCharacterReceived;
                                InputText = result.Answer.text ?? "Error: No response received.";
                                if (Config.IsChineseRegion)
                                    IsTipVisibility = Visibility.Visible;
                            }
                            TranslateIsEnabled = true;
                            // Here the points-lack case arrives as the status message string
                            // "19105" rather than a numeric status.
                            if (result.StatusMessage == "19105")
                            {
                                if (MessageDialogHelper.ShowCancel(
                                    LangEx.Get("Tips"),
                                    LangEx.Get("PointsLackTip") + "\n" + string.Format(LangEx.Get("RemainingPoints"), VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus),
                                    LangEx.Get("Buy"),
                                    () => VipInfo.DoPurchase("AI")
                                    ))
                                {
                                    await VipInfo.RefreshActiveInfo();
                                }
                            }
                            return;
                        }
                        catch (Exception ex)
                        {
                            log.Error("An error occurred: " + ex.Message);
                            // A cancelled request clears whatever partial text had streamed in.
                            if (ex is TaskCanceledException)
                            {
                                InputText = string.Empty;
                            }
                            if(ex is WebServerException)
                            {
                                BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                            }
                            return;
                        }
                        finally
                        {
                            // 恢复输入始终有效
                            isManualInput = true;
                        }
                    }
                }));
            }
        }

        public RelayCommand UploadTxtCommand
        {
            get
            {
                return uploadTxtCommand ?? (uploadTxtCommand = new RelayCommand(() =>
                {
                    Dictionary<string, string> dic = new Dictionary<string, string>
                    {
                        { "mode", Type == 0 ? "single": "multi"},
                        { "event_name", "button_click" },
                        { "button_name", "upload_file_text_to_speech" },
                        { "page_name", $"{Id}" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                    // Uploading is blocked while the writer streams or a translation runs.
                    if (!isManualInput || IsGifEnabled)
                    {
                        WarningPrompt(LangEx.Get("RetryWarning"));
                        return;
                    }
                    IsTipVisibility = Visibility.Collapsed;
                    OpenFileDialog openFileDialog = new OpenFileDialog
                    {
                        Filter = "TextFile (*.txt)|*.txt"
                    };

                    if (openFileDialog.ShowDialog() == true)
                    {
                        try
                        {
                            // File.ReadAllText decodes as UTF-8 unless a byte-order mark names
                            // another encoding.
                            string fileContent = File.ReadAllText(openFileDialog.FileName);
                            // Single mode keeps up to 30000 characters, multi mode 10000. A
                            // 45000-character file in single mode keeps its first 30000.
                            var Limit = Type == 0 ? 30000 : 10000;
                            InputText = TruncateContentIfNecessary(fileContent,Limit);
                            log.Info("Document content has been successfully uploaded and assigned to InputText。");
                        }
                        catch (Exception ex)
                        {
                            log.Error($"Error occurred while reading file: {ex.Message}");
                        }
                    }
                }));
            }
        }
        public RelayCommand DownloadCommand
        {
            get
            {
                return downloadCommand ?? (downloadCommand = new RelayCommand(() =>
                {
                    Dictionary<string, string> dic = new Dictionary<string, string>
                    {
                        { "mode", Type == 0 ? "single": "multi"},
                        { "event_name", "button_click" },
                        { "button_name", "click_download_file" },
                        { "page_name", $"{Id}" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);


                    // The save dialog only appears once a conversion has left a file at
                    // OutputPath; otherwise the command only logs.
                    if (!string.IsNullOrEmpty(OutputPath) && File.Exists(OutputPath))
                    {
                        // The suggested name is TitleName with invalid characters replaced, and
                        // the filter reuses the result file's extension.
                        SaveFileDialog saveFileDialog = new SaveFileDialog
                        {
                            FileName = MakeValidFileName(TitleName),
                            DefaultExt = Path.GetExtension(OutputPath),
                            Filter = $"Audio Files|*{Path.GetExtension(OutputPath)}"
                        };

                        if (saveFileDialog.ShowDialog() == true)
                        {
                            try
                            {
                                // Overwrite is allowed because the save dialog has already asked
                                // before replacing an existing file.
                                File.Copy(OutputPath, saveFileDialog.FileName, true);
                                WarningPrompt(Lang.Get("DownloadSuccessfulTip", false, false));
                                log.Info($"The audio file has been successfully saved to: {saveFileDialog.FileName}");
                            }
                            catch (Exception ex)
                            {
                                log.Error($"Error occurred while saving the file: {ex.Message}");
                            }
                        }
                    }
                    else
                    {
                        log.Info("File not found or does not exist for download.");
                    }
                }));
            }
        }

        public RelayCommand UploadBackgroundMusicCommand
        {
            get
            {
                return uploadBackgroundMusicCommand ?? (uploadBackgroundMusicCommand = new RelayCommand(async () =>
                {
                    try
                    {
                        // Keeps the music popup open while the modal file dialog has focus; the
                        // finally block releases it.
                        IsPopuStaysOpen = true;
                        // 创建文件对话框，提示用户选择MP3文件
                        OpenFileDialog openFileDialog = new OpenFileDialog
                        {
                            Filter = "MP3 Files (*.mp3)|*.mp3",
                            Title = LangEx.Get("UploadLocalMusic")
                        };

                        bool? result = openFileDialog.ShowDialog();

                        if (result == true)
                        {
                            string mp3FilePath = openFileDialog.FileName;

                            // 验证文件路径是否有效
                            if (string.IsNullOrEmpty(mp3FilePath) || !File.Exists(mp3FilePath))
                            {
                                Console.WriteLine("Invalid file path or file does not exist.");
                                return;
                            }

                            // 暂停正在播放的媒体播放器
                            MediaPlayerElement.PauseLast();

                            // The item is created before InitUploadFile and takes url, duration
                            // and oss_uri from VideoUrl, Duration and OssUri. Those are copied
                            // only when VideoUrl is non-empty afterwards.
                            var newBackgroundMusicItem = new BackgroundMusic
                            {
                                title = Path.GetFileName(mp3FilePath),
                                MusicType = BackgroundMusic.BackgroundMusicType.userMusic,
                            };
                            await this.InitUploadFile(mp3FilePath, null);

                            // 设置 VideoUrl 和其他相关属性
                            if (!string.IsNullOrEmpty(this.VideoUrl))
                            {
                                newBackgroundMusicItem.url = this.VideoUrl;
                                newBackgroundMusicItem.duration = (int)this.Duration;
                                newBackgroundMusicItem.oss_uri = this.OssUri;
                                // An uploaded item gets id 0, which OnBackgroundMusicSelected
                                // later uses to find it again.
                                newBackgroundMusicItem.id = 0;
                            }

                            // 调用处理背景音乐选择的方法
                            OnBackgroundMusicSelected(newBackgroundMusicItem);
                        }
                        else
                        {
                            // Cancelling the dialog falls back to the no-music choice.
                            HandleNoFileSelected();
                        }
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine("An error occurred: " + ex.Message);
                    }
                    finally
                    {
                        IsPopuStaysOpen = false;
                    }
                }));
            }
        }

        protected virtual void OnBackgroundMusicSelected(BackgroundMusic newBackgroundMusicItem)
        {
            // The new item is assigned first so UpdateBackgroundMusicList can place it in slot 0;
            // it is then reselected from the list.
            SelectedBackgroundMusicItem = newBackgroundMusicItem;
            UpdateBackgroundMusicList();

            // 如果背景音乐列表中存在相同 id 的项，则选择该项
            if (BackgroundMusicItems != null && BackgroundMusicItems.Any())
            {
                // The uploaded item now sits at index 0 with id 0, so FirstOrDefault finds it
                // before the no-music item at index 1, which also has id 0.
                SelectedBackgroundMusicItem = BackgroundMusicItems.FirstOrDefault(bgm => bgm.id == newBackgroundMusicItem.id);
            }
            else
            {
                SelectedBackgroundMusicItem = null;
            }
        }

        private void UpdateBackgroundMusicList()
        {
            if (BackgroundMusicItems == null)
            {
                BackgroundMusicItems = new ObservableCollection<BackgroundMusic>();
            }

            // Slot 0, which BackgroundMusicData fills with the upload entry, is overwritten by the
            // selected item, so at most one user track is listed.
            if (BackgroundMusicItems.Count > 0)
            {
                BackgroundMusicItems[0] = SelectedBackgroundMusicItem;
            }
            else
            {
                BackgroundMusicItems.Add(SelectedBackgroundMusicItem);
            }
        }

        private void HandleNoFileSelected()
        {
            // With fewer than two entries a detached no-music placeholder is selected. Otherwise
            // index 1 is selected, which BackgroundMusicData fills with the no-music entry.
            if (BackgroundMusicItems == null || BackgroundMusicItems.Count < 2)
            {
                SelectedBackgroundMusicItem = new BackgroundMusic
                {
                    title = LangEx.Get("SelectBackgroundMusicIndex"),
                    MusicType = BackgroundMusic.BackgroundMusicType.noneMusic,
                };
            }
            else
            {
                SelectedBackgroundMusicItem = BackgroundMusicItems[1];
            }
        }
        public AsyncRelayCommand ConvertCommand
        {
            get
            {
                return convertCommand ?? (convertCommand = new AsyncRelayCommand(async () =>
                {
                    try
                    {
                        if (!VipInfo.IsLogin)
                        {
                            // Shows the login window; the check right after stops the command if
                            // the user is still not logged in.
                            Passport.Instance.ShowAccountWindow(false);
                        }
                        //只有Vip能使用
                        if (!VipInfo.IsLogin) return;
                        bool isSingle = this is SingleTextToAudioViewModel;
                        if(isSingle)
                        {
                            // Single mode writes the trimmed text back, which reruns the InputText
                            // setter before the checks below.
                            InputText = InputText.Trim();
                        }
                        // Playback is stopped before the empty-text check, so even a conversion
                        // that ends early pauses audition and preview.
                        BeforeConvert();
                         
                        // 对单人版进行内容检查（多人版不需要）
                        if (isSingle && string.IsNullOrEmpty(InputText))
                        {
                            return;
                        }

                        // Stops here if the user declines to replace the existing result.
                        if (!ConfirmOverwrite())
                        {
                            return; // 用户取消覆盖操作，直接返回
                        }

                        // 重置进度条和显示状态
                        ConversionPogress = 0;
                        IsPogressVisibility = Visibility.Visible; // 显示进度条

                        // 检查用户积分
                        int point = await Convertlimit(() => IsConvertSkip);
                        // With IsConvertSkip as the skip function, a user with no points but free
                        // uses left gets 1 and continues; 0 stops.
                        if (point == 0)
                        {
                            IsPogressVisibility = Visibility.Collapsed; // 如果积分不足，隐藏进度条
                            return;
                        }

                        // 清理状态和执行语音转换
                        foreach (var voice in VoicesItems)
                        {
                            // Audition flags are cleared so no voice item still shows as playing
                            // during conversion.
                            voice.ItemAuditionIsPlay = false;
                        }

                        // 重置非法内容相关内容
                        ShowFullProhibitedList = false;
                        // Prohibited-word state from the previous attempt is cleared before the
                        // new conversion can fill it again.
                        HasExactMatches = false;
                        ProhibitedWords.Clear();
                        

                        // 等待语音转换任务完成
                        await ExecuteSpeechProcessAsync(0, isSingle);

                        // 刷新免费积分信息
                        await RefreshFreeTip();
                    }
                    catch (Exception ex)
                    {
                        log.Error("Error in StartConversionCommand: " + ex.Message);
                    }
                    finally
                    {
                        // AfterConvert runs on every path, including early returns; the line after
                        // the finally block runs only when the try block completes or its catch
                        // handles an error.
                        AfterConvert();
                    }
                    IsPogressVisibility = Visibility.Collapsed; 
                }, null));
            }
        }

        public RelayCommand<AITextToVoiceRichTextBox> FindNextInvalidTextCommand
        {
            get
            {
                return findNextInvalidTextCommand ?? (findNextInvalidTextCommand = new RelayCommand<AITextToVoiceRichTextBox>(args =>
                {
                    // The rich text box arrives as the command parameter and does the search
                    // itself.
                    args.FindNextInvalidText();
                }));
            }
        }

        #region Internal

        #region 输入文本变化检测
        public async Task InputTextChangedAsync()
        {
            //文本识别语言
            if (!isManualInput)
            {
                // Text streamed by the writer is not sent for detection.
                return;
            }

            // 取消上一个任务
            if (debounceCts != null)
            {
                // Each new edit cancels the pending wait or request, so only the latest text can
                // update the language lists.
                debounceCts?.Cancel();
                debounceCts.Dispose();
                debounceCts = null;
            }

            // 如果输入为空，直接返回
            if (string.IsNullOrWhiteSpace(InputText))
            {
                // Whitespace-only text disables translation and starts no request.
                TranslateIsEnabled = false;
                return;
            }

            // 创建新的取消令牌源和查询任务
            debounceCts = new CancellationTokenSource();
            // The token comes from the source just created, so a later edit can cancel both the
            // delay and the requests that follow it.
            var currentToken = debounceCts.Token;
            IsTipVisibility = Visibility.Collapsed;
            try
            {
                var trim = InputText.Trim();
                if (!string.IsNullOrEmpty(trim))
                {
                    // The language picker appears as soon as there is non-blank text, before the
                    // debounce delay.
                    SpecifiedVisibility = Visibility.Visible;
                    // 等待防抖延迟
                    await Task.Delay(debounceDelay, currentToken);
                    // Detection uses the trimmed text plus the app UI language code. A non-empty
                    // reply becomes DetectionCurrentLanguage and reloads the lists under the same
                    // token.
                    var requestResult = await AITextToAudioProcess.PostTranslationLangAsync(Lang.GetLangCode(AppSettings.Language), trim, currentToken);
                    if (!string.IsNullOrEmpty(requestResult))
                    {
                        DetectionCurrentLanguage = requestResult;
                        await LoadAndUpdateLanguageAsync(requestResult, currentToken);
                    }
                }
            }
            catch (Exception ex)
            {
                // 捕获并忽略任务取消异常
                if (!(ex is TaskCanceledException))
                {
                    // Cancellation caused by a newer edit is expected and is not logged.
                    log.Error("Abnormal input content: " + ex.Message + ex.InnerException?.Message);
                }
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
            }
           
        }
        #endregion
        #region 合法性验证
        private bool ConfirmOverwrite()
        {
            // The user is asked only when a previous result file still exists. sure stays false
            // unless the confirm callback runs while the dialog is up, so closing the dialog
            // cancels.
            if (!string.IsNullOrEmpty(OutputPath) && File.Exists(OutputPath))
            {
                bool sure = false;
                MessageDialogHelper.ShowSureTip(functionSwitchVM, LangEx.Get("ConversionTips"), () => sure = true);

                return sure;
            }
            return true;
        }
        #endregion

        #region 语音转换处理
        protected void AITextToAudioProcess_ProgressCallBack(int progress)
        {
            // Attached to the process object's ProgressCallBack only for the duration of a speech
            // request.
            ConversionPogress = progress;
        }

        /// <summary>
        /// truncation carries the multi-user trial count, and isSingleUser picks the single or
        /// multi variant.
        /// </summary>
        protected abstract Task<SpeechResult<SpeechDataBase>> GetSpeechResult(int truncation ,CancellationToken token,bool isSingleUser = true);

        protected virtual Task<SpeechResult<SpeechDataBase>> GetSpeechResult(int truncation, CancellationToken token, string textToProcess)
        {
            // The default ignores textToProcess and always requests the single-user variant;
            // trimmed trial text reaches the service only through an override.
            return GetSpeechResult(truncation, token, true);
        }

        public int WordLimit
        {
            get { return wordLimit; }
            set { Set(ref wordLimit, value); }
        }

        protected virtual bool CheckTrialLimit(out string textToProcess)
        {
            // Starts with the full text, so every path that returns true without the trial branch
            // converts all of it.
            textToProcess = InputText;
            // With no free uses left it returns at once with the full text; the points check has
            // already run.
            if (equity.equity.limit - equity.equity.used <= 0) { return true; }
            WordLimit = equity.equity.limit_word_count;
            // Example: limit_word_count 500 and 620 characters of text bring up the dialog, and
            // choosing the trial converts the first 500 characters.
            if (InputText.Length > WordLimit)
            {
                int closeType = 0;
                // Which button callback ran is recorded in closeType and read after the dialog
                // returns; closing by any other means leaves it at 0.
                MessageDialogHelper.ShowCancel(
               LangEx.Get("Tips"), string.Format(LangEx.Get("TrialText"), WordLimit)+"\n"+ string.Format(LangEx.Get("EstimatedDeduction"), Granulating),

                LangEx.Get("Buy"), string.Format(LangEx.Get("TrialBtn"), WordLimit),
                () =>
                {
                    closeType = 1;
                    return VipInfo.DoPurchase("AI");
                },
                () =>
                {
                    closeType = 2;
                    return true;
                });

                switch (closeType)
                {
                    case 1:
                        // Buying cancels this conversion after starting a refresh of account info.
                        VipInfo.RefreshActiveInfo();
                        return false;
                    case 2:
                        TrialCutText = InputText.Substring(0, WordLimit);
                        textToProcess = TrialCutText;
                        return true; // 正常进行语音转换
                    default:
                        return false; // 默认取消操作
                }
            }
            return true;
        }

        /// <summary>
        /// The base cost is 0, so ExecuteSpeechProcessAsync enters the trial path only when the
        /// point total is 0 or below.
        /// </summary>
        public virtual int CalculateDeductionPoints()
        { 
            return 0;
        }

        

        // 执行语音处理的核心逻辑
        private async Task ExecuteSpeechProcessAsync(int truncation, bool isSingleUser = true)
        {
            // A conversion still running is cancelled so only the latest one can finish.
            if (speechCancellationTokenSource != null)
            {
                speechCancellationTokenSource.Cancel();
                speechCancellationTokenSource.Dispose();
                speechCancellationTokenSource = null;
            }
            //避免短时间内多次点击开始转换（需要在状态变化时释放）
            speechCancellationTokenSource = new CancellationTokenSource();
            // This token flows into GetSpeechResult and the download. ResetData cancelling the
            // same source stops an ongoing conversion.
            var token = speechCancellationTokenSource.Token;

            try
            {
                // 获取当前时间并格式化为 "Y-m-d H:i:s"
                string formattedTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                // A fixed prefix plus the local 24-hour time. DownloadCommand later suggests it as
                // the file name, where the colons of 14:05:09 turn into 14-05-09.
                TitleName = "reccloud-" + formattedTime;

                var textToProcess = InputText;

                // 检查用户的积分状态
                int points = await ConvertlimitSilent(() => IsConvertSkip);
                // The silent check shows no dialogs, since ConvertCommand has already run the
                // interactive one; the cost is computed right after.
                Granulating = CalculateDeductionPoints();

                // 如果用户积分不足或试用积分不足，按照试用逻辑处理
                if (points <= Granulating)
                {
                    // Example: 5 points against a cost of 8 takes this trial path, and so does 0
                    // points against the base cost of 0.
                    if (isSingleUser)
                    {
                        // 单用户情况
                        if (!CheckTrialLimit(out textToProcess))
                        {
                            return;
                        }
                    }
                    else
                    {
                        // 多用户情况
                        string number = "0";
                        // In multi-user mode the out string is parsed as an integer. When it
                        // parses, it becomes truncation for GetSpeechResult.
                        if (!CheckTrialLimit(out number))
                        {
                            return;
                        }
                        if (!string.IsNullOrEmpty(number))
                        {
                            // 解析数量并更新 truncation
                            if (int.TryParse(number, out int realNumebr))
                            {
                                truncation = realNumebr;
                            }
                        }
                    }
                }

                // 订阅进度回调事件
                AITextToAudioProcess.ProgressCallBack += AITextToAudioProcess_ProgressCallBack;

                // 调用历史任务或直接转换逻辑
                var speechResult = await GetSpeechResult(truncation, token, textToProcess);

                // 处理结果：检查转换是否成功
                AITextToAudioProcess.ProgressCallBack -= AITextToAudioProcess_ProgressCallBack;

                // A missing result or a state below 1 goes to HandleIllegalContentAsync, which
                // also covers points lack and generic failure. State 1 is success; higher states
                // do nothing.
                if (speechResult?.data == null || speechResult.data.state < 1)
                {
                    await HandleIllegalContentAsync(speechResult, token);
                    return;
                }

                if (speechResult.data.state == 1)
                {
                    await HandleSuccessfulConversionAsync(speechResult.data, token);
                }
            }
            catch (Exception ex)
            {
                // TaskCanceledException derives from OperationCanceledException, so a cancelled
                // conversion is logged as such but gets no failure dialog.
                if (ex is TaskCanceledException)
                {
                    log.Info("task is canceled！");
                }

                if (ex is WebServerException webServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(webServerException.Data);
                }
                else if (!(ex is OperationCanceledException))
                {
                    log.Error("Error during speech conversion: " + ex.Message);
                    ConvertFailDialog.ShowDialog(LangEx.Get("FailedRenew"), "", LangEx.Get("OK"), false);
                }

                // The progress handler is also removed here, so a failed request does not leave it
                // attached to the process object.
                AITextToAudioProcess.ProgressCallBack -= AITextToAudioProcess_ProgressCallBack;
            }
            finally
            {
                // 隐藏进度条
                IsPogressVisibility = Visibility.Collapsed;
            }
        }

       
        // 输出处理
        protected async Task HandleSuccessfulConversionAsync(SpeechDataBase speechData,CancellationToken cancellationToken = default)
        {
            // 获取文件名部分并下载音频文件
            string fileName = new Uri(speechData.file).Segments.LastOrDefault();
            // Results go into an Audio folder under App.TempDir, named after the last segment of
            // the result URL. A file already present under that name is reused, not downloaded
            // again.
            if (!Directory.Exists(Path.Combine(App.TempDir, "Audio")))
            {
                Directory.CreateDirectory(Path.Combine(App.TempDir, "Audio"));
            }
            // Setting OutputPath enables DownloadCommand and makes ConfirmOverwrite ask before the
            // next conversion.
            this.OutputPath = Path.Combine(App.TempDir, "Audio", fileName);

            // 下载音频文件
            await DownloadFileIfNotExistsAsync(speechData.file, OutputPath, cancellationToken);
            log.Info("Audio download successful:" + OutputPath);

            // 处理结果
            IsPlayerVisibility = Visibility.Visible; // 展示播放按钮
            // The downloaded file is imported through the base class, and its first item becomes
            // SourceItem for preview.
            var items = await this.GetVideoItems(new List<string> { OutputPath });
            await base.ImportFile(items);
            var firstItem = items.FirstOrDefault();
            SourceItem = firstItem;

            // 如果未取消，生成预览
            if (!cancellationToken.IsCancellationRequested)
            {
                // Preview starts only if the conversion was not cancelled meanwhile.
                SetPreview(false, 0);
            }
            // RefreshFreeTip below is started without being awaited; ConvertCommand awaits its own
            // call after this method returns.
            log.Info("Audio conversion complete:" + OutputPath);

            // 更新免费积分信息
            RefreshFreeTip();
        }

        // 处理非法内容的显示逻辑
        protected SpeechResult<SpeechDataBase> HandleProhibitedWordsResult(SpeechResult<SpeechDataBase> result)
        {
            // A result with data but no task id is treated as a prohibited-words rejection. The
            // words are published in ProhibitedWords and a new result carrying only status,
            // message and the word list is returned; anything else passes through unchanged.
            if (result.data != null && string.IsNullOrEmpty(result.data.task_id))
            {
                ProhibitedWords = result.data.prohibited_words != null
                    ? new ObservableCollection<string>(result.data.prohibited_words)
                    : new ObservableCollection<string>();

                var speechResult = new SpeechResult<SpeechDataBase>
                {
                    status = result.status,
                    message = result.message,
                    data = new SpeechDataBase { prohibited_words = result.data.prohibited_words }
                };

                return speechResult;
            }

            return result;
        }


        public string ProcessProhibitedWords(List<string> prohibitedWords, string inputText)
        {
            // The published list and the match flag are reset on every call, and the list is
            // refilled with every word afterwards.
            ProhibitedWords.Clear();
            HasExactMatches = false;

            if (prohibitedWords == null || !prohibitedWords.Any())
            {
                ShowFullProhibitedList = false;
            }

            foreach (var word in prohibitedWords)
            {
                // Contains is ordinal and case-sensitive. Only the first word found is masked, and
                // Replace masks every occurrence of it, so words foo and bar with text "foo bar
                // foo" give "*** bar ***".
                if (inputText.Contains(word))
                {
                    HasExactMatches = true;
                    inputText = inputText.Replace(word, "***");
                    ShowFullProhibitedList = false;
                    break;
                }
            }

            // The full word list is published whether or not anything matched.
            foreach (var item in prohibitedWords)
            {
                ProhibitedWords.Add(item);
            }

         
            return inputText;
        }


        // 提取非法内容处理的逻辑
        protected async Task HandleIllegalContentAsync(SpeechResult<SpeechDataBase> speechResult, CancellationToken cancellationToken = default)
        {
            ProhibitedWords.Clear();
            // 当检测到非法词汇时，显示MessageDialog
            if (speechResult.data != null)
            {
                // Data without a word list skips this block and falls through to the generic
                // failure dialog below.
                if (speechResult.data.prohibited_words != null)
                {
                    bool isIllegal = false;
                    // 处理非法词汇的逻辑

                    string processedText = ProcessProhibitedWords(speechResult.data.prohibited_words, InputText);

                    // No listed word appears literally in the text, so the dialog shows the whole
                    // list. Confirming turns on the full-list display.
                    if (!HasExactMatches)
                    {
                        var sensitiveContentMessage = LangEx.Get("SensitiveContentTip2");
                        var allProhibitedWords = string.Join(", ", speechResult.data.prohibited_words);
                        var fullMessage = $"{sensitiveContentMessage}: {allProhibitedWords}";

                        // isIllegal is read right after the dialog call, so it reflects only a
                        // confirmation made while the dialog was up.
                        MessageDialogHelper.ShowSurRedTip(functionSwitchVM, LangEx.Get("SensitiveContentTip1"),fullMessage, () => isIllegal = true);
                        // 如果用户点击确认
                        if (isIllegal)
                        {
                            ShowFullProhibitedList = true;
                        }
                    }
                    else
                    {
                        // At least one word matched, so the user may accept the masked text
                        // produced above.
                        IsPogressVisibility = Visibility.Collapsed;
                        MessageDialogHelper.ShowSureTip(functionSwitchVM, LangEx.Get("IllegalTips"), () => isIllegal = true);
                        
                        // 如果用户点击确认
                        if (isIllegal)
                        {
                            ShowFullProhibitedList = false;
                            // 将输入文本替换为处理过的版本
                            InputText = processedText;
                        }
                    }
                    return;
                }


            }
            else
            {
                // With status 19916 and no data, the server's message is offered as the
                // replacement text.
                if (speechResult?.status == 19916)
                {
                    IsPogressVisibility = Visibility.Collapsed;
                    bool isIllegal = false;
                    MessageDialogHelper.ShowSureTip(functionSwitchVM, LangEx.Get("IllegalTips"), () => isIllegal = true);

                    if (isIllegal)
                    {
                        // 将输入文本替换为处理过的版本
                        InputText = speechResult.message;
                    }
                    return;
                }
                else if (speechResult.status == 19105)
                {
                    IsPogressVisibility = Visibility.Collapsed;
                    // A cancelled conversion skips the points-lack dialog.
                    if (cancellationToken.IsCancellationRequested) return;
                    if (MessageDialogHelper.ShowCancel(
                        LangEx.Get("Tips"),
                        LangEx.Get("PointsLackTip") + "\n" +
                        string.Format(LangEx.Get("RemainingPoints"), VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus),
                        LangEx.Get("Buy"),
                        () => VipInfo.DoPurchase("AI")))
                    {
                        await VipInfo.RefreshActiveInfo();
                    }
                    return;
                }
            }
            // 默认情况下显示错误信息
            var message = LangEx.Get("FailedRenew");
            // The generic failure text is used unless the result state is -8, which selects a
            // different message.
            switch (speechResult.data?.state)
            {
                case -8:
                    message = LangEx.Get("ConvertFail3");
                    break;
                default:
                    break;
            }
            ConvertFailDialog.ShowDialog(message, "", LangEx.Get("OK"), false);
        }

        protected async Task DownloadFileIfNotExistsAsync(string fileUrl, string outputPath, CancellationToken cancellationToken = default)
        {
            if (!File.Exists(outputPath))
            {
                // 仅在文件不存在时执行下载
                using (var downloadStream = await HttpHelper.Download(fileUrl))
                {
                    // The download goes to a .tmp file first and is renamed afterwards, so
                    // outputPath only appears once the copy has completed. The cancellation token
                    // stops the copy between reads.
                    using (var fileStream = new FileStream($"{outputPath}.tmp", FileMode.OpenOrCreate))
                    {
                        await downloadStream.CopyToAsync(fileStream, 81902, cancellationToken);
                    }
                }

                // 下载完成后，将临时文件重命名为正式文件
                File.Move($"{outputPath}.tmp", outputPath);
            }
        }

        public async Task RefreshFreeTip()
        {
            // 获取积分数据
            equity = await GetEquityDataAsync(Type);

            // A null record hides the free tip; the button tip takes the price from the record.
            if (equity != null)
            {
                // 月会员免费使用
                StartConversionBtnTip = string.Format(LangEx.Get("StartConversionBtnTip2"), equity.equity.price.ToString());
                // The free tip shows only for a logged-in user with uses left and text within the
                // word limit. With limit 3 and used 3 it stays hidden.
                if (!VipInfo.IsLogin)
                {
                    // 未登录
                    IsVisibilityFreeTip = Visibility.Collapsed;
                }
                else
                {
                    // 根据数据判断是否显示免费积分提示
                    IsVisibilityFreeTip = (equity.equity.limit - equity.equity.used > 0 &&
                        InputText.Length <= equity.equity.limit_word_count)
                        ? Visibility.Visible
                        : Visibility.Collapsed;

                    // 更新文本限制数
                    this.WordLimit = equity.equity.limit_word_count;
                }
            }
            else
            {
                log.Error("Failed to refresh data");
                // 数据为空时，隐藏免费提示
                IsVisibilityFreeTip = Visibility.Collapsed;
            }
            if (Type == 1)
            {
                // Multi mode also loads the type-2 record and leaves its tip to the
                // OnContentChanged override.
                equity2 = await GetEquityDataAsync(2);
                if (equity2 != null)
                {
                    // 月会员免费使用
                    StartConversionBtnTip2 = string.Format(LangEx.Get("StartConversionBtnTip2"), equity2.equity.price.ToString());
                    if (!VipInfo.IsLogin)
                    {
                        // 未登录
                        IsVisibilityFreeTip2 = Visibility.Collapsed;
                    }
                    else
                    {
                        OnContentChanged();
                    }
                }
                else
                {
                    log.Error("Failed to refresh data2");
                    // 数据为空时，隐藏免费提示
                    IsVisibilityFreeTip2 = Visibility.Collapsed;
                }
            }
        }

        /// <summary>
        /// Subclass hook run after equity2 loads for a logged-in user; the base does nothing.
        /// </summary>
        public virtual void OnContentChanged()
        {
        }



        // 获取 EquityData 数据，调用 API 获取积分数据
        public async Task<EquityData> GetEquityDataAsync(int type)
        {
            // On failure the error is logged and reported, and a new EquityData comes back instead
            // of an exception.
            try
            {
                var equityDataResult = await AITextToAudioProcess.GetEquityData(Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language), type);
                return equityDataResult;
            }
            catch (Exception ex)
            {
                if (ex is WebServerException webServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
                log.Error($"Error fetching equity data: {ex.Message}");
                return new EquityData();
            }
        }

        public async Task BackgroundMusicData()
        {
            // Not awaited by the constructor; the list is requested with the app UI language code.
            var backgroundMusicDataResult = await AITextToAudioProcess.GetBackgroundMusicData(Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language));
            BackgroundMusicItems = new ObservableCollection<BackgroundMusic>();
            // An empty reply leaves the list empty with nothing selected. Otherwise the list
            // becomes the upload entry, the no-music entry, then the fetched tracks.
            BackgroundMusicItems.AddRange(backgroundMusicDataResult);
            // 添加自定义选项
            if (BackgroundMusicItems.Count > 0)
            {
                // 自定义项：上传音频
                BackgroundMusicItems.Insert(0, new BackgroundMusic
                {
                    id = -1,
                    title = LangEx.Get("UploadLocalMusic"),
                    url = "",
                    oss_uri = "",
                    duration = 0,
                    ItemVolume = 50,
                    MusicType = BackgroundMusic.BackgroundMusicType.userMusic,
                });
                // 自定义项：无背景音乐
                BackgroundMusicItems.Insert(1, new BackgroundMusic
                {
                    id = 0,
                    title = LangEx.Get("NoBackgroundMusic"),
                    url = "",
                    oss_uri = "",
                    duration = 0,
                    ItemVolume = 50,
                    MusicType = BackgroundMusic.BackgroundMusicType.noneMusic,
                });
                // SelectedText is set only on the no-music entry, which the next line makes the
                // default choice.
                BackgroundMusicItems[1].SelectedText = LangEx.Get("SelectBackgroundMusicIndex");
                 
                SelectedBackgroundMusicItem = BackgroundMusicItems[1];

            }
        }
        #endregion



        // 自动截断内容，限制最大长度
        private string TruncateContentIfNecessary(string content, int maxLength)
        {
            // Length counts UTF-16 characters, not words, so a 12000-character file with a limit
            // of 10000 keeps the first 10000 characters.
            if (content.Length > maxLength)
            {
                log.Info($"The uploaded document exceeds {maxLength} words. Content is truncated.");
                return content.Substring(0, maxLength);
            }
            return content;
        }

        protected string MakeValidFileName(string name)
        {
            // Every character Path.GetInvalidFileNameChars lists is replaced with '-', so "a:b?"
            // becomes "a-b-".
            string illegalChars = new string(Path.GetInvalidFileNameChars());
            foreach (var c in illegalChars)
            {
                name = name.Replace(c, '-');
            }
            return name;
        }

        //语言加载和发言人更新
        private async Task LoadAndUpdateLanguageAsync(string newLanguage, CancellationToken cancellationToken = default)
        {
            try
            {
                // The language list is requested in the app UI language when it is in
                // supportLanguage, otherwise in English.
                string langCode = Lang.GetLangCode(AppSettings.Language);
                if (!supportLanguage.Contains(langCode))
                {
                    langCode = "en";
                }
                var languageResult = await AITextToAudioProcess.GetTranslationLanguagesAsync(langCode,cancellationToken);
                // The full reply is cached unfiltered; the exclusion below only affects the
                // derived lists.
                CacheLanguageList = languageResult;
                // 定义需要排除的语言代码
                var excludedLangCode = DetectionCurrentLanguage;

                // 获取当前的所有语言
                var filteredLanguageList = CacheLanguageList
                                                .Where(languageItem => languageItem.language_name != excludedLangCode)
                                                .ToList();
                // 更新源语言列表
                LanguageItems = new ObservableCollection<LanguageItem>(filteredLanguageList);

                // Target and source lists are rebuilt only while there is text; otherwise
                // LanguageTags and TextLangsTags keep their previous contents.
                if (!string.IsNullOrEmpty(InputText))
                {
                    LanguageTags = new ObservableCollection<string>(LanguageItems.Select(item => item.language_tag));
                    TextLangsTags = new ObservableCollection<LanguageItem>(CacheLanguageList.ToList());
                    // 创建并插入 “AI智能识别”语音
                    var aiRecognitionItem = new LanguageItem
                    {
                        language_tag = LangEx.Get("AIRecognitionText"),
                        language_name = DetectionCurrentLanguage,
                        IsAIRecognition = true
                    };

                    // 将 “AI智能识别”项插入到列表的顶部
                    TextLangsTags.Insert(0, aiRecognitionItem);
                    // Selecting the AI recognition item runs its setter, which requests sound
                    // types for the detected language.
                    SelectedTextLangItem = aiRecognitionItem;
                }


                LanguageNames = new List<string>(LanguageItems.Select(item => item.language_name));
                // newLanguage is the detected code when called from detection, and
                // DetectionCurrentLanguage when called from the constructor or ResetData.
                await UpdateSoundTypesAsync(newLanguage, cancellationToken);
            }
            catch (Exception ex)
            {
                log.Error($"Error during language or sound type update: {ex.Message}");
                if(ex is WebServerException webServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
            }
        }

        public async Task UpdateSoundTypesAsync(string language, CancellationToken cancellationToken = default)
        {
            // Repeat requests for the same language return here. The language is recorded before
            // the request is made, so the early return applies whatever the request's outcome.
            if (language.Equals(currentVoiceLang))
            {
                return;
            }
            currentVoiceLang = language;
            SelectedCurrentLanguage = language;
            try
            {
                // Sound types are requested for the chosen language, labelled in the app UI
                // language.
                var typesResult = await AITextToAudioProcess.GetTranslationSoundTypesAsync(SelectedCurrentLanguage, Lang.GetLangCode(AppSettings.Language), cancellationToken);
                // A reply without categories keeps the previous list and skips the hook.
                if (typesResult.categories != null)
                {
                    SoundTypeItems = typesResult.categories;
                    // Subclass hook after a new sound type list is published.
                    AfterUpdateSoundTypes();
                }
            }
            catch (Exception ex)
            {
                if (ex is WebServerException webServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
            }
        }

        private void UpdateSelectedLanguageButtonState()
        {
            // Enabled exactly when a translation target tag is set.
            IsSelectedLanguageEnabled = TranslationSelectedLanguageItem != null;
        }

        private static string GetLangName(string langCode)
        {
            // The code is lower-cased and trimmed, so " JA " maps like "ja". Several aliases share
            // one name, and unknown codes give "".
            langCode = langCode.ToLower().Trim();
            switch (langCode)
            {
                case "fr":
                    return "French";

                case "de":
                    return "German";

                case "it":
                    return "Italian";

                case "es":
                case "sp":
                    return "Spanish";

                case "pt":
                case "br":
                    return "PortugueseBrazil";

                case "nl":
                    return "Dutch";

                case "jp":
                case "ja":
                    return "Japanese";

                case "hk":
                case "zh":
                case "cn":
                    return "ChineseSimplified";

                case "tw":
                    return "ChineseTraditional";

                case "cz":
                case "cs":
                    return "Czech";

                case "dk":
                case "da":
                    return "Danish";

                case "fi":
                    return "Finnish";

                case "el":
                case "gr":
                    return "Greek";

                case "hu":
                    return "Hungarian";

                case "no":
                    return "Norwegian";

                case "pl":
                    return "Polish";

                case "se":
                case "sv":
                    return "Swedish";

                case "tr":
                    return "Turkish";

                case "sl":
                    return "Slovenian";
                
                case "ru":
                    return "Russian";

                case "ko":
                    return "Korean";

                case "ar":
                    return "Arabic";

                case "id":
                    return "Indonesian";

                case "ms":
                    return "Malay";

                case "vi":
                    return "Vietnamese";

                case "hi":
                    return "Hindi";

                case "th":
                    return "Thai";

                default:
                    return "";
            }
        }


        protected virtual void  BeforeListenItem(VoicesItem item)
        {
        }

        protected virtual void OnBackMusicChanged()
        {
        }

        protected virtual void InputTextChanged()
        {
            // The free tip follows each text change while a record is loaded: shown when uses
            // remain and the length fits limit_word_count.
            if (equity != null)
            {
                IsVisibilityFreeTip = (equity.equity.limit - equity.equity.used > 0 &&
                InputText.Length <= equity.equity.limit_word_count)
                    ? Visibility.Visible
                    : Visibility.Collapsed;
            }
        }

        protected virtual void BeforeConvert()
        {
            // Audition and preview playback are both stopped before a new conversion starts.
            Stop();
            mediaPlayer?.Close();
            PlayerVM.PlayerServer?.Pause();
        }

        protected virtual void AfterConvert()
        {
        }

        protected virtual void AfterUpdateSoundTypes()
        {
        }

        protected virtual void AfterVoiceRefresh()
        {
        }

        public virtual void ResetData()
        {
            // All three pending operations are cancelled before state is cleared, so none of them
            // can write into the reset fields afterwards.
            if (speechCancellationTokenSource != null)
            {
                speechCancellationTokenSource.Cancel();
                speechCancellationTokenSource.Dispose();
                speechCancellationTokenSource = null;
            }
            if (helpWriteCancelTokenSource != null)
            {
                helpWriteCancelTokenSource.Cancel();
                helpWriteCancelTokenSource.Dispose();
                helpWriteCancelTokenSource = null;
            }
            if (debounceCts != null)
            {
                debounceCts.Cancel();
                debounceCts.Dispose();
                debounceCts = null;
            }
            PlayerVM.PlayerServer?.StopPlay();
            IsPogressVisibility = Visibility.Collapsed;
            // Detached explicitly although the process object is replaced below, so no streamed
            // chunk reaches InputText after the reset.
            AITextToAudioProcess.OnCharacterReceived -= AITextToAudioProcess_OnCharacterReceived;
            HelpWriteText = "";
            IsPlayerVisibility = Visibility.Collapsed;
            OutputPath = "";
            ProhibitedWords.Clear();
            // A fresh process object starts with the current passport token and no handlers.
            AITextToAudioProcess = new AITextToAudioProcess(Id, Passport.Instance.ApiToken);
            // Languages are reloaded without awaiting, as in the constructor.
            LoadAndUpdateLanguageAsync(DetectionCurrentLanguage);
        }

        public override void SwitchCancel()
        {
            // The reset runs first and the free-trial refresh is started afterwards without
            // awaiting, then the base class handles the switch.
            ResetData();
            RefreshFreeTip();
            base.SwitchCancel();
        }
        private string GetLimitedInputText()
        {
            // At most the first 100 characters are sent as the voice sample text; 250 characters
            // give the first 100, and empty text gives "".
            return string.IsNullOrEmpty(InputText) ? string.Empty : InputText.Length <= 100 ? InputText : InputText.Substring(0, 100);
        }

        protected virtual async Task UpdateVoiceItems(string soundType, string applang, CancellationToken cancellationToken = default)
        {
            string inputTextLimited = GetLimitedInputText();

            // Voices come back sorted by favorite, largest first. OrderByDescending is stable, so
            // the server's order holds among equal values. AfterVoiceRefresh runs only when the
            // list is non-empty.
            try
            {
                // 获取语音数据
                var voicesResult = await AITextToAudioProcess.GetVoicesAsync(soundType, applang, SelectedCurrentLanguage, inputTextLimited,Type, cancellationToken);
                // 按 favorite 值从大到小排序（收藏的语音排在最前）
                var sortedItems = voicesResult.items
                    .OrderByDescending(item => item.favorite) // 按 favorite 值从大到小排序
                    .ToList();
                // 更新语音项并通知 UI
                VoicesItems = new ObservableCollection<VoicesItem>(sortedItems);
                // 语音刷新后的额外逻辑处理
                if (VoicesItems != null && VoicesItems.Count > 0)
                {
                    AfterVoiceRefresh();
                }
            }
            catch (Exception ex)
            {
                if (ex is WebServerException webServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
            }
        }
        
        public async Task<int> Convertlimit(Func<bool> skipFunc = null)
        {
            // Returns the point total, or 1 when the total is 0 or less and skipFunc allows a free
            // use. Callers stop on 0.
            int reccloudPoints = 0;

            if (VipInfo.IsLogin)
            {
                // 刷新vip信息
                await VipInfo.RefreshActiveInfo();

                // 获取用户积分
                var accountInfo = VipInfo.RecCloudAccountInfo;
                // A missing account or points object leaves the total at 0.
                if (accountInfo != null && accountInfo.Points != null)
                {
                    // Permanent and bonus points are added: 3 permanent plus 2 bonus gives 5.
                    reccloudPoints = accountInfo.Points.Permanent + accountInfo.Points.Bonus;
                }

                // 记录积分
                convertlimitTimes = reccloudPoints;
                log.Info($"ConvertlimitTimes_point:{reccloudPoints}");

                // 检查积分是否足够
                if (convertlimitTimes <= 0)
                {
                    // Free uses waive the points-lack dialog; the 1 returned lets the caller
                    // continue.
                    if (skipFunc != null && skipFunc())
                    {
                        return 1;
                    }

                    // The dialog is reported to analytics with a fixed page name, whatever Id
                    // holds.
                    Dictionary<string, string> dic = new Dictionary<string, string>
                    {
                        { "event_name", "pop_show"},
                        { "pop_show", "pop_name" },
                        { "pop_name", "point_not_enough_dialog" },
                        { "page_name", "text-to-speech" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                    await Task.Delay(100);
                    // 弹出积分不足提示，询问是否购买
                    if (MessageDialogHelper.ShowCancel(
                        LangEx.Get("Tips"),
                        LangEx.Get("PointsLackTip") + "\n" + string.Format(LangEx.Get("RemainingPoints"), reccloudPoints),
                        LangEx.Get("Buy"),
                        () => VipInfo.DoPurchase("AI")))
                    {
                        // After the dialog the method still returns the old total, so a purchase
                        // does not let the current conversion go ahead.
                        await VipInfo.RefreshActiveInfo();
                    }
                }
            }
            else
            {
                // 用户未登录，弹出登录提示
                var result = await VipInfo.ShowActiveLimited(LangEx.Get("PleaseOpenVipToOutput"));
                // A login from the prompt refreshes account info and reads the new total.
                if (result)
                {
                    // 登录成功后，刷新vip信息
                    await VipInfo.RefreshActiveInfo();
                    reccloudPoints = VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus;
                }

                // 如果用户登录成功，递归检查积分
                if (Passport.Instance.IsLogin)
                {
                    // The check uses Passport.Instance.IsLogin rather than the prompt's result.
                    // After a refresh of the free tips, a second pass takes the logged-in branch
                    // and its total replaces the one read above.
                    await RefreshFreeTip();
                    reccloudPoints =  await Convertlimit(skipFunc);
                }
            }

            return reccloudPoints;
        }

        public async Task<int> ConvertlimitSilent(Func<bool> skipFunc = null)
        {
            // Same totals and skip rule as Convertlimit, but never prompts: a user not logged in
            // simply gets whatever account info reports.
            int reccloudPoints = 0;

            // 刷新vip信息
            await VipInfo.RefreshActiveInfo();

            // 获取用户积分
            var accountInfo = VipInfo.RecCloudAccountInfo;
            if (accountInfo != null && accountInfo.Points != null)
            {
                reccloudPoints = accountInfo.Points.Permanent + accountInfo.Points.Bonus;
            }

            // 检查积分是否足够
            if (reccloudPoints <= 0)
            {
                // Example: 0 points with free uses left returns 1, so ExecuteSpeechProcessAsync
                // compares 1 with the cost.
                if (skipFunc != null && skipFunc())
                {
                    return 1;
                }
            }

            // 记录积分
            log.Info($"ConvertlimitTimes_point:{reccloudPoints}");

            return reccloudPoints;
        }

        //文本转语音需要
        public void WarningPrompt(string txt)
        {
            // The text shows at once and is cleared two seconds after the most recent call.
            LimitedTip = txt;

            // A new timer is created only when none is running. Its tick clears the text, stops
            // the timer and nulls the field so the next warning starts fresh.
            if (tipTimer == null)
            {
                tipTimer = new DispatcherTimer();
                tipTimer.Interval = TimeSpan.FromSeconds(2); // 设置定时器间隔为2秒
                tipTimer.Tick += (s, e) =>
                {
                    LimitedTip = "";
                    tipTimer.Stop();
                    tipTimer = null;
                };
                tipTimer.Start(); // 启动定时器
            }
            else
            {
                // A warning arriving while one is shown restarts the two-second count rather than
                // adding a second timer.
                tipTimer.Stop(); // 如果定时器已存在，重置它
                tipTimer.Start();
            }
        }

        public bool WarningTip()
        {
            // Returns true, and warns, while the AI writer is streaming into InputText.
            if (!isManualInput)
            {
                WarningPrompt(LangEx.Get("RetryWarning"));
                return true;
            }
            return false;
        }
        #region preview
        public void SetPreview(bool playing, double progress)
        {
            // The player is stopped before SourceItem is previewed at the given position.
            PlayerVM.PlayerServer?.StopPlay();
            PlayerService.Preview(SourceItem, playing, progress, 1);
        }

        //播放
        protected void PLay(string url)
        {
            // The player is created lazily, and any clip already playing is stopped before the new
            // URL opens.
            if (mediaPlayer == null)
            {
                mediaPlayer = new MediaPlayer();
            }
            this.mediaPlayer.Stop();
            // Every "https" in the URL is replaced with "http" before it is opened.
            this.mediaPlayer.Open(new Uri(url.Replace("https", "http")));
            this.mediaPlayer.Play();
        }

        protected void Stop()
        {
            this.mediaPlayer?.Stop();
        }
        #endregion
        #endregion
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(TextToAudioViewModelBase));
        /// <summary>
        /// App UI languages accepted when requesting the language list; any other code makes
        /// LoadAndUpdateLanguageAsync ask with "en".
        /// </summary>
        private static List<string> supportLanguage = new List<string>() { "zh", "en", "de", "ja", "es", "fr", "pt", "it", "tw" };
    }
}
