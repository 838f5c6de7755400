/*
 * Drives a text-to-speech screen: the user types or generates text, the text's language is
 * detected, and the language, style and voice lists are refreshed from the AITextToAudioProcess
 * service before a Pro-only conversion starts. Text changes flow through the InputText setter into
 * a debounced detection call, which may reload the language list. That reload feeds
 * UpdateSoundTypesAsync, which in turn feeds UpdateVoiceItems, so the style list must be loaded
 * before voices are requested. CacheLanguageList, DetectionCurrentLanguage, SelectedSoundTypeIndex
 * and CurrentIndex are state shared across these calls. The shared process object also carries the
 * streaming and progress callbacks.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Net.Http;
using System.Threading.Tasks;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.Passport;
using RecCloud.WebServer;
using RecCloud.WebServer.Model.AITextToVoice;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.Linq;
using Zenvitor.CommUtilities;
using Lang = Zenvitor.CommUtilities.Native.Lang;
using Config = Zenvitor.CommUtilities.Native.Config;
using Zenvitor.LightEditorPro.Controls;
using System.Threading;
using Zenvitor.LightEditorPro.Helpers;
using System.IO;
using Zenvitor.WPS;
using System.Windows;
using Zenvitor.LightEditorPro.Services;
using log4net;
using log4net.Util;
using RecCloud.CustomControl.Dialogs;
using Newtonsoft.Json;
using RecCloud.CustomControl;
using System.Windows.Media;
using SharpVectors.Converters;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class AITextToVoiceViewModel : VideoOperateViewModel
    {
        private static ILog log = LogManager.GetLogger(typeof(AITextToVoiceViewModel));

        /// <summary>
        /// Single service instance built with the passport token in the constructor; every command
        /// and list refresh goes through it, and its OnCharacterReceived and ProgressCallBack hooks
        /// are set per operation.
        /// </summary>
        private AITextToAudioProcess AITextToAudioProcess;

        /// <summary>
        /// Cleared while help-write output is streamed into InputText, so the setter leaves
        /// TranslateIsEnabled alone; the generate command restores it in its finally block.
        /// </summary>
        private bool isManualInput = true;
        /// <summary>
        /// Position returned by the server for random keywords and stories; both random commands
        /// read and overwrite it, so the next request continues from where the last one left off.
        /// </summary>
        private int CurrentIndex;
        ProgressDialog dialog;
        /// <summary>
        /// Shared by PLay and Stop; created lazily on the first PLay.
        /// </summary>
        private MediaPlayer mediaPlayer;
        private string conversionBtnTip = string.Format(Lang.Get("StartConversionBtnTip3"), 1);

        public AITextToVoiceViewModel()
        {
            AITextToAudioProcess = new AITextToAudioProcess(Passport.Instance.ApiToken);
            // Fire-and-forget: loads the language list, then styles and voices, for the software's
            // own language code; exceptions inside are caught and written to the console by
            // LoadAndUpdateLanguageAsync.
            _ = LoadAndUpdateLanguageAsync(DetectionCurrentLanguage);
        }

        /// <summary>
        /// 转换按钮提示
        /// </summary>
        public string ConversionBtnTip
        {
            get => conversionBtnTip;
            set => Set(ref conversionBtnTip, value);
        }

        private int startConversionPogress;

        /// <summary>
        /// 开始转换
        /// </summary>        
        public int StartConversionPogress
        {
            get => startConversionPogress;
            set => Set(ref startConversionPogress, value);
        }

        private System.Windows.Visibility isPogressVisibility = System.Windows.Visibility.Collapsed;

        /// <summary>
        /// 开始转换进度
        /// </summary>
        public System.Windows.Visibility IsPogressVisibility
        {
            get => isPogressVisibility;
            set => Set(ref isPogressVisibility, value);
        }


        private ObservableCollection<LanguageItem> languageItems;

        /// <summary>
        /// 当前语言列表
        /// </summary>
        public ObservableCollection<LanguageItem> LanguageItems
        {
            get => languageItems;
            set => Set(ref languageItems, value);
        }

        private List<LanguageItem> cacheLanguageList;

        /// <summary>
        /// 缓存的语言列表
        /// </summary>
        public List<LanguageItem> CacheLanguageList
        {
            get => cacheLanguageList;
            set => Set(ref cacheLanguageList, value);
        }

        private List<string> soundtypeItems;

        /// <summary>
        /// 风格列表
        /// </summary>
        public List<string> SoundTypeItems
        {
            get => soundtypeItems;
            set => Set(ref soundtypeItems, value);
        }

        private int selectedLanguageItemIndex = -1;

        public int SelectedLanguageItemIndex
        {
            get => selectedLanguageItemIndex;
            set
            {
                // Only a real change triggers the refresh. The sound-type reload uses the detected
                // language, not the newly picked one, and the button state follows whether any
                // item is selected (-1 means none).
                if (Set(ref selectedLanguageItemIndex, value))
                {
                    _ = UpdateSoundTypesAsync(DetectionCurrentLanguage).ConfigureAwait(false);
                    UpdateSelectedLanguageButtonState();
                }
            }
        }


        private bool isSelectedLanguageEnabled;

        /// <summary>
        /// 选中的语言的启禁
        /// </summary>
        public bool IsSelectedLanguageEnabled
        {
            get => isSelectedLanguageEnabled;
            set => Set(ref isSelectedLanguageEnabled, value);
        }


        private ObservableCollection<string> languageTags;

        /// <summary>
        /// 语言列表
        /// </summary>
        public ObservableCollection<string> LanguageTags
        {
            get => languageTags;
            set => Set(ref languageTags, value);
        }

        private List<string> languageNames;

        public List<string> LanguageNames
        {
            get => languageNames;
            set => Set(ref languageNames, value);
        }


        private int selectedSoundTypeIndex;

        /// <summary>
        /// 当前选中的风格索引
        /// </summary>
        public int SelectedSoundTypeIndex
        {
            get => selectedSoundTypeIndex;
            set
            {
                Set(ref selectedSoundTypeIndex, value);
                // Unlike the other setters, this refreshes styles and voices on every assignment,
                // even when the index is unchanged. That is why UpdateSoundTypesAsync writes the
                // backing field directly instead of going through this setter.
                _ = UpdateSoundTypesAsync(DetectionCurrentLanguage).ConfigureAwait(false);
            }
        }


        private ObservableCollection<VoicesItem> voicesItems;
        /// <summary>
        /// 音色列表
        /// </summary>
        public ObservableCollection<VoicesItem> VoicesItems
        {
            get => voicesItems;
            set => Set(ref voicesItems, value);
        }


        private VoicesItem selectedVoiceItem;

        /// <summary>
        /// 当前选中的音色
        /// </summary>
        public VoicesItem SelectedVoiceItem
        {
            get => selectedVoiceItem;
            set => Set(ref selectedVoiceItem, value);
        }



        private string inputText;

        /// <summary>
        /// 输入的文本
        /// </summary>
        public string InputText
        {
            get => inputText;
            set
            {
                Set(ref inputText, value);
                // isManualInput is false during a help-write generation, so streamed
                // chunks do not toggle the translate button; the generate command sets it itself.
                if (isManualInput)
                {
                    TranslateIsEnabled = !string.IsNullOrEmpty(value);
                }
                // Every change, including each streamed chunk, restarts the 500 ms debounce, so
                // detection runs only once the text stops changing; the conversion button follows
                // whether the text is non-empty.
                _ = InputTextChangedAsync().ConfigureAwait(false);
                IsStartConversionEnabled = !string.IsNullOrEmpty(value);
            }
        }


        private string helpWriteText;

        /// <summary>
        /// 我来帮你写的文本
        /// </summary>
        public string HelpWriteText
        {
            get => helpWriteText;
            set
            {
                // Set returns false when the value is unchanged, so the generate button is only
                // re-evaluated on real edits.
                if (Set(ref helpWriteText, value))
                {
                    GeneratedIsEnabled = !string.IsNullOrEmpty(value);
                }
            }
        }


        private bool generatedIsEnabled;

        /// <summary>
        /// 我来帮你写——生成的按钮
        /// </summary>
        public bool GeneratedIsEnabled
        {
            get => generatedIsEnabled;
            set => Set(ref generatedIsEnabled, value);
        }


        private bool translateIsEnabled;

        /// <summary>
        /// 这个是我的翻译按钮
        /// </summary>
        public bool TranslateIsEnabled
        {
            get => translateIsEnabled;
            set => Set(ref translateIsEnabled, value);
        }

        private string detectionCurrentLanguage = Lang.GetLangCode(AppSettings.Language);

        /// <summary>
        /// 检测语言
        /// </summary>
        public string DetectionCurrentLanguage { get => detectionCurrentLanguage; set => Set(ref detectionCurrentLanguage, value); }

        private bool isHelpMeWritePopup;

        /// <summary>
        /// 帮选按钮控制
        /// </summary>
        public bool IsHelpMeWritePopup
        {
            get => isHelpMeWritePopup;
            set => Set(ref isHelpMeWritePopup, value);
        }

        private bool isTranslationPopup;

        /// <summary>
        /// 翻译按钮控制
        /// </summary>
        public bool IsTranslationPopup
        {
            get => isTranslationPopup;
            set => Set(ref isTranslationPopup, value);
        }




        private bool isGifEnabled;

        /// <summary>
        /// 图片是否显示
        /// </summary>
        public bool IsGifEnabled { get => isGifEnabled; set => Set(ref isGifEnabled, value); }



        private bool isStartConversionEnabled;

        /// <summary>
        /// 开始转换按钮的启禁使能
        /// </summary>
        public bool IsStartConversionEnabled { get => isStartConversionEnabled; set => Set(ref isStartConversionEnabled, value); }

        /// <summary>
        /// Replaced on every InputTextChangedAsync call; cancelling the previous source aborts that
        /// call's pending delay.
        /// </summary>
        private CancellationTokenSource debounceCts;
        private readonly TimeSpan debounceDelay = TimeSpan.FromMilliseconds(500);

        /// <summary>
        /// Debounces language detection: each call cancels the previous call's wait. With
        /// keystrokes 200 ms apart, only the last call survives its 500 ms delay and reaches the
        /// server. The token covers only the delay, so a detection request already in flight still
        /// completes. When the detected code differs from DetectionCurrentLanguage, the language,
        /// style and voice lists are all reloaded; otherwise only the property is assigned its
        /// current value. Cancellation ends in the empty TaskCanceledException handler, and other
        /// errors are only written to the console.
        /// </summary>
        public async Task InputTextChangedAsync()
        {
            debounceCts?.Cancel();
            debounceCts = new CancellationTokenSource();
            var cancellationToken = debounceCts.Token;

            try
            {
                // Whitespace-only text skips detection but has still cancelled any pending one
                // above.
                if (!string.IsNullOrEmpty(InputText.Trim()))
                {
                    await Task.Delay(debounceDelay, cancellationToken);

                    var newLanguage = await AITextToAudioProcess.PostTranslationLangAsync(Lang.GetLangCode(AppSettings.Language), InputText);

                    if (DetectionCurrentLanguage != newLanguage)
                    {
                        await LoadAndUpdateLanguageAsync(newLanguage);
                    }
                    else
                    {
                        DetectionCurrentLanguage = newLanguage;
                    }
                }
            }
            catch (TaskCanceledException) { }
            catch (Exception ex)
            {
                Console.WriteLine("Error: " + ex.Message);
            }
        }
       

        private RelayCommand<AITextToVoiceRichTextBox> findNextInvalidTextCommand;

        /// <summary>
        /// Delegates to the rich text box passed as the command parameter; args is dereferenced
        /// without a check, so the binding must supply the box.
        /// </summary>
        public RelayCommand<AITextToVoiceRichTextBox> FindNextInvalidTextCommand => findNextInvalidTextCommand ?? (findNextInvalidTextCommand = new RelayCommand<AITextToVoiceRichTextBox>((args) =>
        {
            args.FindNextInvalidText();
        }));

        private RelayCommand listeningPlayCommand;

        /// <summary>
        /// 试听播放
        /// </summary>
        public RelayCommand ListeningPlayCommand => listeningPlayCommand ?? new RelayCommand(async () =>
        {
            // This local player shadows the shared field, so Stop and PLay do not affect previews
            // started here.
            MediaPlayer mediaPlayer = new MediaPlayer();

            if (SelectedVoiceItem != null)
            {
                try
                {
                    System.Uri mediaUri = new Uri(SelectedVoiceItem.url, UriKind.Absolute);
                    // The URL is probed with a GET first. A non-success status is logged and
                    // nothing is played; a malformed URL or network failure lands in the catch
                    // below.
                    using (HttpClient httpClient = new HttpClient())
                    {
                        HttpResponseMessage response = await httpClient.GetAsync(mediaUri);
                        if (!response.IsSuccessStatusCode)
                        {
                            Console.WriteLine($"无法访问URL，状态码: {response.StatusCode}");
                            return;
                        }
                    }

                    mediaPlayer.Open(mediaUri);
                    mediaPlayer.Play();
                }
                catch (Exception ex)
                {
                    Console.WriteLine("无法播放音频: " + ex.ToString());
                }
            }
        });

        private RelayCommand randomBtnCommand;

        public RelayCommand RandomBtnCommand => randomBtnCommand ?? (randomBtnCommand = new RelayCommand(async () =>
        {
            // CurrentIndex is sent so the server can return the next keyword, and the returned
            // index is stored for the following call. Setting HelpWriteText also enables the
            // generate button when the keyword is non-empty.
            RandomData dataItem = await AITextToAudioProcess.GetRandomWordsAsync(Lang.GetLangCode(AppSettings.Language), CurrentIndex);

            HelpWriteText = dataItem.keyword;

            CurrentIndex = dataItem.index;
        }));

        private  RelayCommand randomStoryCommand;
        
        /// <summary>
        /// 随机取一段话
        /// </summary>
        public RelayCommand RandomStoryCommand => randomStoryCommand ?? new RelayCommand(async () =>
        {
             // Clearing first empties the box while the request runs; because the text changes
             // twice, the detection debounce restarts for the new story.
             InputText = "";

             RandomStoryData dataItem = await AITextToAudioProcess.GetRandomStoryAsync(Lang.GetLangCode(AppSettings.Language), CurrentIndex);

             InputText = dataItem.story;

             CurrentIndex = dataItem.index;
        });

        private RelayCommand translationCommand;
        /// <summary>
        /// 这个是我的翻译
        /// </summary>
        public RelayCommand TranslationCommand => translationCommand ?? (translationCommand = new RelayCommand(async () =>
        {
            IsTranslationPopup = false;

            // Shows the busy animation for the duration of the request.
            IsGifEnabled = true;

            // LanguageNames is built in the same order as LanguageItems, so the selected index
            // maps directly to a target name. For example, if the software language is en and the
            // list is en, fr, ja, the filtered names are fr, ja and index 1 picks ja. An empty
            // result leaves the existing text in place.
            var translateResults = await AITextToAudioProcess.ExecuteTranslationProcess(InputText, LanguageNames[SelectedLanguageItemIndex]);

            if (!string.IsNullOrEmpty(translateResults))
            {
                InputText = translateResults;
            }

            IsGifEnabled = false;
        }));

        private RelayCommand helpWriteGeneratedCommand;

        public RelayCommand HelpWriteGeneratedCommand => helpWriteGeneratedCommand ?? (helpWriteGeneratedCommand = new RelayCommand(async () =>
        {
            IsHelpMeWritePopup = false;
            // Disables manual-input handling and the translate button before streaming starts, so
            // partial output cannot be translated mid-generation.
            isManualInput = false;
            InputText = "";
            TranslateIsEnabled = false;

            try
            {
                // Each received chunk is appended on the UI thread through the dispatcher because
                // InputText is a bound property; every append also restarts the detection
                // debounce.
                AITextToAudioProcess.OnCharacterReceived = (s) =>
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        if (!string.IsNullOrEmpty(s))
                        {
                            InputText += s;
                        }
                    });
                };

                HelpWriteRequestResult result = await AITextToAudioProcess.HelpWriteRequest(HelpWriteText, DetectionCurrentLanguage);

                // When the final answer carries text, it replaces the streamed text; otherwise
                // whatever was streamed stays.
                if (!string.IsNullOrEmpty(result.Answer?.text))
                {
                    InputText = result.Answer.text ?? "Error: No response received.";
                }
                TranslateIsEnabled = true;

                // A specific status code from the service shows a message box; the code is
                // compared as a string.
                if (result.StatusMessage == "19105")
                {
                    System.Windows.MessageBox.Show("点数不足");
                }
            }
            catch (Exception ex)
            {
                System.Windows.MessageBox.Show($"An error occurred: {ex.Message}");
            }
            finally
            {
                // Runs on success and failure alike, so manual-input handling is always restored
                // and the translate button reflects whether any text ended up in the box.
                isManualInput = true;
                TranslateIsEnabled = !string.IsNullOrEmpty(InputText);
            }
        }));

        private RelayCommand startConversionCommand;

        /// <summary>
        /// 开始转换
        /// </summary>
        public RelayCommand StartConversionCommand => startConversionCommand ?? (startConversionCommand = new RelayCommand(async () =>
        {
            // Non-Pro users only see the purchase dialog; no request is made.
            if (!Config.IsPro)
            {
                PublicHelper.ShowPurchaseDialog("time_toVoice");
               
                return;
            }
            try
            {
               
                System.DateTime time = DateTime.Now;
                // The timestamp goes down to seconds, so two conversions started in the same
                // second get the same file name.
                string dispName = time.ToString("yyyy-MM-dd HH:mm:ss");

                IsPogressVisibility = System.Windows.Visibility.Visible;

                string filename = "winreccloud-" + dispName;

                // The handler is attached for this run only and detached after it, so repeated
                // conversions do not stack progress handlers.
                AITextToAudioProcess.ProgressCallBack += AITextToAudioProcess_ProgressCallBack;

                // Needs a selected voice: SelectedVoiceItem is dereferenced here, and a null voice
                // ends in the general catch.
                var result = await AITextToAudioProcess.ProcessSpeechTask("mp3", 1, 2, InputText, filename, SelectedVoiceItem.voice, 100);

                AITextToAudioProcess.ProgressCallBack -= AITextToAudioProcess_ProgressCallBack;

                // A null result and any state other than 1 are treated alike, with only a console
                // message; the progress panel is hidden either way.
                if (!(result?.state == 1))
                {
                    Console.WriteLine("处理失败或未获取到结果数据。");
                }


                IsPogressVisibility = System.Windows.Visibility.Collapsed;
            }
            catch (FileFormatException fEx)
            {
                PublicHelper.ShowErrorMsg("fileformat_err", Lang.Get("ObjectsCapture"));
                return;
            }
            catch (Exception ex)
            {
                // Detaches the progress handler and hides the panel, which the try path would
                // otherwise have done.
                AITextToAudioProcess.ProgressCallBack -= AITextToAudioProcess_ProgressCallBack;
                IsPogressVisibility = System.Windows.Visibility.Collapsed;
                System.Windows.MessageBox.Show($"An error occurred: {ex.Message}");
            }
        }));

        private void AITextToAudioProcess_ProgressCallBack(int obj)
        {
            // Raised by the service during conversion; the value is copied straight into the bound
            // progress property.
            StartConversionPogress = obj;
        }

        /// <summary>
        /// 使用新的语言获得音色列表和风格列表
        /// </summary>
        /// <param name="newLanguage"></param>
        /// <returns></returns>
        private async Task LoadAndUpdateLanguageAsync(string newLanguage)
        {
            try
            {
                // The language list is always requested in the software's language, whatever
                // newLanguage is. It replaces the cache that UpdateSoundTypesAsync checks against.
                var languageData = await AITextToAudioProcess.GetTranslationLanguagesAsync(Lang.GetLangCode(AppSettings.Language));
                CacheLanguageList = languageData.language_list;

                var softwareLangCode = Lang.GetLangCode(AppSettings.Language);
                // Drops entries whose language_name equals the software language code, leaving
                // only translation targets. LanguageItems, LanguageTags and LanguageNames are then
                // built from the same filtered list, so their indexes line up.
                var filteredList = CacheLanguageList.Where(languageItem => languageItem.language_name != softwareLangCode).ToList();

                LanguageItems = new ObservableCollection<LanguageItem>(filteredList);
                LanguageTags = new ObservableCollection<string>(LanguageItems.Select(item => item.language_tag));
                LanguageNames = new List<string>(LanguageItems.Select(item => item.language_name));

                // Styles and voices are loaded only after the cache is filled, since
                // UpdateSoundTypesAsync looks the language up in it; any failure along the chain
                // is only written to the console.
                await UpdateSoundTypesAsync(newLanguage);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error during language or sound type update: " + ex.Message);
            }
        }


        /// <summary>
        /// 更新风格列表
        /// </summary>
        /// <param name="language"></param>
        /// <returns></returns>
        private async Task UpdateSoundTypesAsync(string language)
        {
            var applang = GetApplicationLanguage();

            // Checked against the unfiltered cache. A language missing from it falls back to en,
            // so a detected code absent from language_list makes both the style and voice requests
            // use en.
            if (!CacheLanguageList.Any(item => item.language_name == language))
            {
                language = "en";
            }

            // Set here, so after a fallback the rest of the screen sees en as the detected
            // language.
            DetectionCurrentLanguage = language;
            var soundTypesResult = await AITextToAudioProcess.GetTranslationSoundTypesAsync(DetectionCurrentLanguage, applang);

            SoundTypeItems = soundTypesResult.categories;

            // Written to the backing field with a manual notification, which bypasses the
            // SelectedSoundTypeIndex setter and the extra refresh it would start. For example,
            // index 5 with a new list of 3 styles becomes 0.
            if (selectedSoundTypeIndex < 0 || selectedSoundTypeIndex >= SoundTypeItems.Count)
            {
                selectedSoundTypeIndex = 0;
                RaisePropertyChanged(nameof(SelectedSoundTypeIndex));
            }

            await UpdateVoiceItems(language);
        }

        /// <summary>
        /// 更新音色列表
        /// </summary>
        /// <param name="applang"></param>
        /// <returns></returns>
        private async Task UpdateVoiceItems(string applang)
        {
            // Only the first 100 characters of the text go with the voice request. The argument
            // passed in from UpdateSoundTypesAsync is the content language, the same value as
            // DetectionCurrentLanguage.
            var trimmedInputText = GetLimitedInputText();

            // SelectedSoundTypeIndex is kept across language changes; UpdateSoundTypesAsync resets
            // it to 0 when it falls outside the new SoundTypeItems.
            var voicesResult = await AITextToAudioProcess.GetVoicesAsync(
                SoundTypeItems[SelectedSoundTypeIndex],
                applang,
                DetectionCurrentLanguage,
                trimmedInputText);

            // The whole voice list is replaced and the first voice selected; an empty list leaves
            // the previous SelectedVoiceItem in place.
            VoicesItems = new ObservableCollection<VoicesItem>(voicesResult.items);

            if (VoicesItems != null && VoicesItems.Count > 0)
            {
                SelectedVoiceItem = VoicesItems[0];
            }
        }

        /// <summary>
        /// 获得的语言
        /// </summary>
        /// <returns></returns>
        private string GetApplicationLanguage()
        {
            // In the Chinese region, style names are requested in zh regardless of the interface
            // language.
            return Config.IsChineseRegion ? "zh" : Lang.GetLangCode(AppSettings.Language);
        }

        /// <summary>
        /// 获得最大的字数
        /// </summary>
        /// <returns></returns>
        private string GetLimitedInputText()
        {
            var trimmedText = string.IsNullOrEmpty(InputText) ? string.Empty : InputText;
            // Null or empty text yields an empty string. A 250-character text is cut to its first
            // 100 characters; shorter text is returned unchanged.
            return trimmedText.Length <= 100 ? trimmedText : trimmedText.Substring(0, 100);
        }

        /// <summary>
        /// 宣誓是否选择语言
        /// </summary>
        private void UpdateSelectedLanguageButtonState()
        {
            // -1 is the no-selection value, so the flag becomes true only once a language is
            // picked.
            IsSelectedLanguageEnabled = SelectedLanguageItemIndex != -1;
        }


        /// <summary>
        /// 播放
        /// </summary>
        private void PLay(string url)
        {
            // One player is reused; stopping it before Open keeps a new URL from overlapping the
            // previous one.
            if (mediaPlayer == null)
                mediaPlayer = new MediaPlayer();

            mediaPlayer.Stop();
            // Every https occurrence in the URL is replaced with http before opening.
            mediaPlayer.Open(new Uri(url.Replace("https", "http")));
            mediaPlayer.Play();
        }

        /// <summary>
        /// 暂停
        /// </summary>
        private void Stop()
        {
            mediaPlayer?.Stop();
        }
    }
}
