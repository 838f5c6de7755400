/*
 * Backs a text-to-voice screen. It loads male and female language voices from the text-language
 * service and shows them in two sorted, filtered collection views: a strip of fixed entries, and a
 * dropdown for every other language. For a preview or an export it resolves a voice, creates a
 * synthesis task, polls the task's progress and downloads the resulting mp3. The constructor runs
 * Init on a background task, and Init builds the views on the dispatcher. PropertyHasChanged then
 * keeps the selection, the shared "more" entry and the CanConvert/CanListening flags consistent as
 * IsMan, CurrentSource, CurrentDrop and ConvertText change. Export runs the base checks, then a
 * points check unless the "source" entry is selected, and then synthesizes at most 30000
 * characters.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Text;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;

using GalaSoft.MvvmLight.Command;
using Microsoft.WindowsAPICodePack.Dialogs;
using Newtonsoft.Json;
using Microsoft.Win32;
using Zenvitor.Media.Editing;
using System.IO;
using Zenvitor.Media.Editing.Model;
using System.Runtime.InteropServices;
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Localization;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Documents;

namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>
    /// Takes its export pipeline, property-change hook, logger, isCancel flag and LimitExport gate
    /// from VideoOperateViewModel.
    /// </summary>
    class OldAiTextToVoiceViewModel : VideoOperateViewModel
    {
        /// <summary>
        /// Holds every voice item of both genders plus the "source" and "more" entries; the surface
        /// view filters this list directly.
        /// </summary>
        public List<LanguageVoice> SurfaceLanguageSource { get; set; } = new List<LanguageVoice>();
        /// <summary>
        /// Set in Init to a new list holding the same item objects as SurfaceLanguageSource, so
        /// field changes on an item show in both.
        /// </summary>
        public List<LanguageVoice> DropLanguageSource { get; set; } = new List<LanguageVoice>();
        private ICollectionView languageView;
        private ICollectionView surfaceLanguageView;
        private ICollectionView dropLanguageView;
        private List<string> surfaceLanguageKeys = new List<string>() { "source", "zh-CN", "en-US", "fr-CH", "more" };
        /// <summary>
        /// Sort rank per language key, and also membership: keys listed here go to the surface
        /// strip and all other keys go to the dropdown; "other" gives 999 to unknown keys.
        /// </summary>
        private Dictionary<string, int> languageOrderPairs = new Dictionary<string, int>();

        public ICollectionView LanguageView
        {
            get
            {
                return languageView;
            }
            set
            {
                Set(nameof(LanguageView), ref languageView, value);
            }
        }

        public ICollectionView SurfaceLanguageView
        {
            get
            {
                return surfaceLanguageView;
            }
            set
            {
                Set(nameof(SurfaceLanguageView), ref surfaceLanguageView, value);
            }
        }

        public ICollectionView DropLanguageView
        {
            get
            {
                return dropLanguageView;
            }
            set
            {
                Set(nameof(DropLanguageView), ref dropLanguageView, value);
            }
        }

        /// <summary>
        /// True selects male voices; both view filters compare each item's IsMan with this value
        /// when they run.
        /// </summary>
        private bool isMan = true;

        public bool IsMan
        {
            get
            {
                return isMan;
            }
            set
            {
                Set(nameof(IsMan), ref isMan, value);
            }
        }

        private string language;

        public string Language
        {
            get
            {
                return language;
            }
            set
            {
                Set(nameof(Language), ref language, value);
            }
        }

        private string convertText = "";

        public string ConvertText
        {
            get
            {
                return convertText;
            }
            set
            {
                Set(nameof(ConvertText), ref convertText, value);
            }
        }

        /// <summary>
        /// Length of the trimmed text in UTF-16 chars, recomputed on every ConvertText change.
        /// </summary>
        private int convertTextCount = 0;

        public int ConvertTextCount
        {
            get
            {
                return convertTextCount;
            }
            set
            {
                Set(nameof(ConvertTextCount), ref convertTextCount, value);
            }
        }



        /// <summary>
        /// Fixed entry with Key "source" and an empty Voice; selecting it makes preview and export
        /// search for a voice and skips the points check.
        /// </summary>
        public LanguageVoice SourceItem { get; set; }
        /// <summary>
        /// A single shared entry whose language fields SetMoreItem overwrites to mirror the
        /// dropdown choice, or resets to the localized "more" label.
        /// </summary>
        public LanguageVoice MoreItem { get; set; }

        private LanguageVoice currentSource;
        public LanguageVoice CurrentSource
        {
            get
            {
                return currentSource;
            }
            set
            {
                Set(nameof(CurrentSource), ref currentSource, value);
            }
        }

        private LanguageVoice currentDrop;

        public LanguageVoice CurrentDrop
        {
            get
            {
                return currentDrop;
            }
            set
            {
                Set(nameof(CurrentDrop), ref currentDrop, value);
            }
        }

        /// <summary>
        /// True only while the trimmed ConvertText is non-empty.
        /// </summary>
        private bool canConvert = false;

        public bool CanConvert
        {
            get
            {
                return canConvert;
            }
            set
            {
                Set(nameof(CanConvert), ref canConvert, value);
            }
        }

        /// <summary>
        /// True when there is text to preview or a real language is selected; see the ConvertText
        /// and CurrentSource cases.
        /// </summary>
        private bool canListening = false;

        public bool CanListening
        {
            get
            {
                return canListening;
            }
            set
            {
                Set(nameof(CanListening), ref canListening, value);
            }
        }

        /// <summary>
        /// True while Listening2 is creating and fetching a preview; every exit path of Listening2
        /// sets it back to false.
        /// </summary>
        private bool isListeningCreate = false;
        public bool IsListeningCreate
        {
            get
            {
                return isListeningCreate;
            }
            set
            {
                Set(nameof(IsListeningCreate), ref isListeningCreate, value);
            }
        }

        public ICommand ConvertCommand { get; private set; }
        public ICommand listeningCommand { get; private set; }
        public ICommand ImportDocumentCommand { get; private set; }

        /// <summary>
        /// Orders are filled before Init starts, because Init reads languageOrderPairs to give each
        /// item its Order.
        /// </summary>
        public OldAiTextToVoiceViewModel()
        {
            // 用于排序
            languageOrderPairs.Clear();
            // Lower numbers sort first, so the strip reads source (0), then the listed languages
            // 1..8, then more (99).
            languageOrderPairs.Add("source", 0);
            languageOrderPairs.Add("zh-CN", 1);
            languageOrderPairs.Add("zh-HK", 2);
            languageOrderPairs.Add("en-US", 3);
            languageOrderPairs.Add("en-GB", 4);
            languageOrderPairs.Add("es-ES", 5);
            languageOrderPairs.Add("ja-JP", 6);
            languageOrderPairs.Add("fr-CH", 7);
            languageOrderPairs.Add("pt-PT", 8);
            languageOrderPairs.Add("more", 99);
            languageOrderPairs.Add("other", 999);


            // The voice-list fetch runs off the UI thread; until Init finishes, the views and
            // SourceItem/MoreItem are null.
            Task.Factory.StartNew(() => { Init(); });


            ConvertCommand = new RelayCommand<object>(param => ConvertCommandImpl(param));
            listeningCommand = new RelayCommand<object>(param => listeningCommandImpl(param));
            ImportDocumentCommand = new RelayCommand<object>(param => ImportDocumentCommandImpl(param));
        }

        /// <summary>
        /// Fetches the voice lists on the calling thread, then moves to the dispatcher to create
        /// the fixed entries and views. The views are bound to the UI, so they have to be made
        /// there.
        /// </summary>
        public void Init()
        {
            GetLanguageVoiceList();

            Application.Current.Dispatcher.Invoke(() =>
            {
                // IsFree is set only on the source entry; IsMan follows the current gender so it
                // matches the filters.
                SourceItem = new LanguageVoice()
                {
                    Language = "",
                    Key = "source",
                    LanguageRemark = "",
                    Name = Localization.Localization.Get("convertSource"),
                    SecondName = "",
                    Voice = "",
                    IsMan = IsMan,
                    IsFree = true
                    
                };
               
                MoreItem = new LanguageVoice()
                {
                    Language = "",
                    Key = "more",
                    LanguageRemark = "",
                    Name = Localization.Localization.Get("moreMore"),
                    SecondName = "",
                    Voice = "",
                    IsMan = IsMan,
                    ShowPopup = true
                };

                // Appended after both gender lists; the sort by Order places them first (0) and
                // after the listed languages (99).
                SurfaceLanguageSource.Add(SourceItem);
                SurfaceLanguageSource.Add(MoreItem);

                // Order comes from the key when it is listed, else 999. For example "zh-HK" gets 2
                // and an unlisted key such as "de-DE" gets 999.
                SurfaceLanguageSource.ToList().ForEach(item =>
                {
                    if (languageOrderPairs.Keys.Contains(item.Key))
                    {
                        item.Order = languageOrderPairs[item.Key];
                    }
                    else
                    {
                        item.Order = languageOrderPairs["other"];
                    }
                });

                SurfaceLanguageView = CollectionViewSource.GetDefaultView(SurfaceLanguageSource);
                SurfaceLanguageView.SortDescriptions.Add(new SortDescription { PropertyName = "Order", Direction = ListSortDirection.Ascending });
                // Listed keys pass only for the current gender, so each listed language shows
                // once; "source" and "more" always pass.
                SurfaceLanguageView.Filter = o =>
                {
                    LanguageVoice lan = o as LanguageVoice;
                    string key = lan.Key;
                    return (languageOrderPairs.Keys.Contains(key) && lan.IsMan == IsMan) || key == "source" || key == "more";
                };
                // Preselects the source entry, which through PropertyHasChanged also resets the
                // more entry and works out CanListening.
                CurrentSource = SourceItem;
                // The same items are shared, but this list is not the one the dropdown view shows.
                DropLanguageSource = SurfaceLanguageSource.Cast<LanguageVoice>().ToList();
                // The dropdown view wraps a further copy of the list, so adding to
                // SurfaceLanguageSource later does not reach it. Every item in it sorts at 999, so
                // the view decides the order among them.
                DropLanguageView = CollectionViewSource.GetDefaultView(SurfaceLanguageSource.Cast<LanguageVoice>().ToList());
                DropLanguageView.SortDescriptions.Add(new SortDescription { PropertyName = "Order", Direction = ListSortDirection.Ascending });
                // The complement of the surface filter on key: only unlisted languages of the
                // current gender, which also keeps out "source" and "more".
                DropLanguageView.Filter = o =>
                {
                    LanguageVoice lan = o as LanguageVoice;
                    string key = lan.Key;
                    return !languageOrderPairs.Keys.Contains(key) && lan.IsMan == IsMan;
                };
            });


        }

        /// <summary>
        /// Runs after the base handler for each property change and keeps selection and flags
        /// consistent; the switch is keyed on the property name string.
        /// </summary>
        public override void PropertyHasChanged(string propertyName = null)
        {
            base.PropertyHasChanged(propertyName);

            switch (propertyName)
            {
                case "IsMan":

                    // The count check avoids touching SourceItem and the views before the voice
                    // lists have loaded.
                    if (SurfaceLanguageSource.Count > 0)
                    {
                        // Refresh re-runs both filters, which read IsMan when they run, so
                        // switching gender swaps the visible voices. The selection then falls back
                        // to source, because the old item may now be hidden.
                        SourceItem.IsMan = IsMan;
                        Refresh();
                        CurrentSource = SourceItem;
                        CurrentDrop = null;
                        // Clears any dropdown choice copied into the more entry, since it belonged
                        // to the other gender.
                        SetMoreItem(null, false);
                    }

                    break;
                case "CurrentDrop":
                    if (CurrentDrop != null)
                    {
                        // Copies the chosen dropdown voice into the shared more entry so the strip
                        // shows what was picked.
                        SetMoreItem(CurrentDrop);
                    }

                    break;
                case "CurrentSource":
                    // Choosing from the strip cancels any dropdown choice.
                    CurrentDrop = null;
                    if (CurrentSource != null)
                    {
                        SetMoreItem(null, false);

                        // With the source entry selected, a preview needs text; any other entry
                        // can be previewed even with empty text. For example, empty text with
                        // en-US gives true, and blank text with source gives false.
                        CanListening = !string.IsNullOrEmpty(ConvertText.Trim()) || (CurrentSource.Key != "source");
                    }


                    break;
                case "ConvertText":
                    CanConvert = !string.IsNullOrEmpty(ConvertText.Trim());
                    // ConvertText is never null because ImportDocumentCommandImpl always assigns a
                    // string. Until Init has set CurrentSource there is nothing to preview; setting
                    // it works CanListening out again.
                    CanListening = CurrentSource != null && (!string.IsNullOrEmpty(ConvertText.Trim()) || (CurrentSource.Key != "source"));
                    // Counts chars of the trimmed text, so "  Hi there  " gives 8.
                    ConvertTextCount = ConvertText.Trim().Count();
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// With isDrop true, selectItem must be non-null and its language, names and voice are
        /// copied into MoreItem. With false, MoreItem is reset to the localized placeholder with
        /// empty fields. Both branches set IsMan to the current gender.
        /// </summary>
        public void SetMoreItem(LanguageVoice selectItem, bool isDrop = true)
        {
            if (isDrop)
            {
                MoreItem.Language = selectItem.Language;
                MoreItem.Name = selectItem.Name;
                MoreItem.SecondName = selectItem.SecondName;
                MoreItem.Voice = selectItem.Voice;
                MoreItem.IsMan = IsMan;
            }
            else
            {
                MoreItem.Language = "";
                MoreItem.Name = Localization.Localization.Get("moreMore");
                MoreItem.SecondName = "";
                MoreItem.Voice = "";
                MoreItem.IsMan = IsMan;
            }
        }

        /// <summary>
        /// When the dropdown popup closes with the more entry selected but no language copied into
        /// it (Language is empty), the selection falls back to the source entry.
        /// </summary>
        public void PopupCloseChanged()
        {
            if (MoreItem.IsSelected)
            {
                if (MoreItem.Language == "")
                {
                    CurrentSource = SourceItem;
                }
            }
        }

        /// <summary>
        /// Both views must exist, which holds only after Init's dispatcher block has run.
        /// </summary>
        public void Refresh()
        {
            SurfaceLanguageView.Refresh();
            DropLanguageView.Refresh();
        }

        /// <summary>
        /// Rebuilds SurfaceLanguageSource from two service calls, one per gender. Male items get
        /// IsMan true and female items false, so a language offered in both appears twice and the
        /// gender filter keeps one. It runs on Init's background thread before the views exist.
        /// </summary>
        public void GetLanguageVoiceList()
        {
            SurfaceLanguageSource.Clear();
            string jsonStrMale = "";
            string jsonStrFemale = "";
            jsonStrMale = TextLanguageOperate.GetAllLanguageVoiceJson("male");
            jsonStrFemale = TextLanguageOperate.GetAllLanguageVoiceJson("female");

            // A null payload or missing items array skips that gender without adding anything.
            LanguageVoiceData[] languageVoices = JsonConvert.DeserializeObject<LanguageVoiceListData>(jsonStrMale)?.items;
            if (languageVoices != null)
            {
                //遍历
                LanguageVoice languageVoice = null;
                string tempStr="";
                int locationNumber = 0;
                int locationNumber1 = 0;
                foreach (LanguageVoiceData item in languageVoices)
                {
                    languageVoice = new LanguageVoice();
                    languageVoice.IsMan = true;
                    languageVoice.Language = item.language;
                    languageVoice.Key = item.language;
                    languageVoice.LanguageRemark = item.language_remark;
                    languageVoice.Voice = item.voice;

                    // The display names come from the localized text for the language code; if
                    // that text is empty, Name and SecondName are left unset.
                    tempStr = Localization.Localization.Get(item.language);
                    if (tempStr!=null && tempStr.Length>0)
                    {
                        locationNumber = tempStr.IndexOf('(');
                        locationNumber1 = tempStr.IndexOf(')');
                        // Needs a '(' after position 0 and a ')' after it. For "Xx(Yy)", '(' is at
                        // 2 and ')' at 5, giving Name "Xx", SecondName Substring(3, 2) = "Yy" and
                        // ThirdName the whole string.
                        if ((locationNumber > 0) && (locationNumber1 > 0)&& (locationNumber1> locationNumber))
                        {
                            languageVoice.Name = tempStr.Substring(0, locationNumber);
                            languageVoice.SecondName = tempStr.Substring(locationNumber + 1, locationNumber1 - locationNumber - 1);
                            languageVoice.ThirdName = tempStr;
                        }
                        else
                        {
                            // Fallback splits the code itself: "en-US" gives Name "en", SecondName
                            // "US" and ThirdName "en(US)". A code without exactly one '-' leaves
                            // the names unset.
                            var list = item.language.Split('-');
                            if (list != null && list.Count() == 2)
                            {
                                languageVoice.Name = list[0];
                                languageVoice.SecondName = list[1];
                                languageVoice.ThirdName = list[0] + "(" + list[1] + ")";
                            }
                        }
                    }

                    SurfaceLanguageSource.Add(languageVoice);

                }
            }

            // The female pass mirrors the male pass, with IsMan false.
            languageVoices = JsonConvert.DeserializeObject<LanguageVoiceListData>(jsonStrFemale)?.items;
            if (languageVoices != null)
            {
                //遍历
                LanguageVoice languageVoice = null;
                string tempStr = "";
                int locationNumber = 0;
                int locationNumber1 = 0;
                foreach (LanguageVoiceData item in languageVoices)
                {
                    languageVoice = new LanguageVoice();
                    languageVoice.IsMan = false;
                    languageVoice.Language = item.language;
                    languageVoice.Key = item.language;
                    languageVoice.LanguageRemark = item.language_remark;
                    languageVoice.Voice = item.voice;
                    tempStr = Localization.Localization.Get(item.language);
                    if (tempStr != null && tempStr.Length > 0)
                    {
                        locationNumber = tempStr.IndexOf('(');
                        locationNumber1 = tempStr.IndexOf(')');
                        if ((locationNumber > 0) && (locationNumber1 > 0) && (locationNumber1 > locationNumber))
                        {
                            languageVoice.Name = tempStr.Substring(0, locationNumber);
                            languageVoice.SecondName = tempStr.Substring(locationNumber + 1, locationNumber1 - locationNumber - 1);
                            languageVoice.ThirdName = tempStr;
                        }
                        else
                        {
                            var list = item.language.Split('-');
                            if (list != null && list.Count() == 2)
                            {
                                languageVoice.Name = list[0];
                                languageVoice.SecondName = list[1];
                                languageVoice.ThirdName = list[0] + "(" + list[1] + ")";
                            }
                        }
                    }
                    SurfaceLanguageSource.Add(languageVoice);
                }
            }
        }

        /// <summary>
        /// Generates a short preview of the current text with the selected voice, waits for the
        /// synthesis task, downloads the mp3 to the temp folder and plays it. It blocks its thread
        /// while polling and downloading, so it is started on a background task. Any exception ends
        /// in the outer catch, which clears IsListeningCreate.
        /// </summary>
        public void Listening2()
        {
            try
            {
                // Invoke rather than BeginInvoke, so the busy flag is set on the UI before any
                // network work starts.
                Application.Current.Dispatcher.Invoke(() => IsListeningCreate = true);

                string voice = CurrentSource.Voice;
                // The timestamp down to milliseconds gives each preview its own file under the
                // textToVoiceListen temp folder.
                string dest = System.IO.Path.Combine(App.TempDir, "textToVoiceListen", DateTime.Now.ToString("yyyyMMdd_ HHmmssfff") + "_voice.mp3");
                string text = ConvertText.Trim();
                string str = "";

                // 如果没有，查询匹配到的音色
                if (voice == "")
                {
                    // The voice search gets at most the first 10 chars of the trimmed text: "Hello
                    // world!" (12 chars) sends "Hello worl".
                    string tempText = text;
                    if (tempText.Count() > 10)
                    {
                        tempText = tempText.Substring(0, 10);
                    }
                    // The gender and language of the selected entry narrow the search; the first
                    // returned voice is used.
                    str = TextLanguageOperate.SearchVoiceJson(VipInfo.ApiToken, CurrentSource.IsMan ? "male" : "female", CurrentSource.Language, tempText);
                    VoiceData[] voiceDatas = JsonConvert.DeserializeObject<VoiceListData>(str).items;
                    if (voiceDatas != null)
                    {
                        VoiceData vData = voiceDatas.FirstOrDefault();
                        voice = vData.voice;
                    }
                }
                // With no voice resolved there is nothing to synthesize, so it clears the busy
                // flag and stops quietly.
                if (voice == "")
                {
                    Application.Current.Dispatcher.Invoke(() => IsListeningCreate = false);

                    return;
                }

                // 创建试听任务
                str = TextLanguageOperate.CreateVoiceTask(VipInfo.ApiToken, text, voice, true);

                // The true flag passed to CreateVoiceTask above marks this as a preview task;
                // export passes false.
                TextToAudioTask textToAudioTask = JsonConvert.DeserializeObject<TextToAudioTask>(str);

                if (textToAudioTask == null)
                {
                    Application.Current.Dispatcher.Invoke(() => IsListeningCreate = false);
                    return;
                }
                string taskId = textToAudioTask.task_id;
                string fileUrl = "";
                TextToAudioTaskInfo textToAudioTaskInfo = new TextToAudioTaskInfo();

                // 循环查询任务状态
                string strVoiceTaskQuery = "";
                DateTime startTime = DateTime.Now;
                Random rnd = new Random();
                // Polls about every 100 ms until progress reaches 100, the shared cancel flag is
                // set or 20 seconds pass; that is at most roughly 200 queries plus request time.
                while (!isCancel && !String.IsNullOrEmpty(textToAudioTask.task_id) && (textToAudioTaskInfo.progress<100) && (DateTime.Now - startTime).TotalSeconds<20)
                {

                    strVoiceTaskQuery = TextLanguageOperate.VoiceTaskQuery(VipInfo.ApiToken, taskId);
                    textToAudioTaskInfo = JsonConvert.DeserializeObject<TextToAudioTaskInfo>(strVoiceTaskQuery);
                    // An unparsable reply is replaced by an empty info object so the loop
                    // condition can still read progress.
                    if (textToAudioTaskInfo == null)
                    {
                        textToAudioTaskInfo = new TextToAudioTaskInfo();
                    }
                    Thread.Sleep(100);
                }
                // Only a finished task supplies a file URL; a timeout or cancel leaves fileUrl
                // empty and shows the failure tip.
                if (textToAudioTaskInfo != null && textToAudioTaskInfo.progress == 100)
                {
                    fileUrl = textToAudioTaskInfo.file;
                }
                if (string.IsNullOrEmpty(fileUrl))
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        IsListeningCreate = false;
                        MessageDialogHelper.ShowInfo(Localization.Localization.Get("FailedTip"));
                    });
                    return;
                }

                //下载
                CancellationToken cancellationToken = new CancellationToken();
                // The event lets this thread wait until the download's completion callback runs,
                // or until starting the download throws.
                ManualResetEventSlim eventFinish = new ManualResetEventSlim();
                try
                {

                    EasyHttp.ProgressChangedDelegate progressCallback = (sender, args) =>
                    { };
                    // Releases the waiting thread first, then plays the file on the dispatcher if
                    // it was written, or just clears the busy flag.
                    EasyHttp.CompletedDelegate completedCallback = (sender, args) =>
                    {
                        if (eventFinish != null)
                            eventFinish.Set();

                        Application.Current.Dispatcher.Invoke(() =>
                        {
                            if (File.Exists(dest))
                            {
                                ListeningAudio(dest);
                            }
                            else
                            {
                                IsListeningCreate = false;
                            }
                        });

                        // The busy flag is cleared half a second after playback starts rather than
                        // at once.
                        if (File.Exists(dest))
                        {
                            Task.Factory.StartNew(() => {
                                Thread.Sleep(500);
                                Application.Current.Dispatcher.Invoke(() => IsListeningCreate = false);
                            });
                        }
                    };

                    EasyHttp dn = new EasyHttp();
                    dn.DownloadFileAsync(fileUrl, progressCallback, completedCallback, true, dest, false, null);
                }
                catch
                {
                    if (eventFinish != null)
                        eventFinish.Set();
                }

                // A default token never cancels, so this waits until Set is called by the
                // completion callback or the catch.
                eventFinish.Wait(cancellationToken);
                eventFinish.Dispose();
                eventFinish = null;

            }
            catch (Exception)
            {
                // Any failure, including a bad search or task reply, only clears the busy flag; no
                // message is shown.
                Application.Current.Dispatcher.Invoke(() => IsListeningCreate = false);
            }


        }

        /// <summary>
        /// A cached preview path: a month-stamped file named after the voice is reused if present.
        /// Otherwise the voice search result's own sample URL is downloaded and played, without
        /// creating a synthesis task.
        /// </summary>
        public void Listening()
        {
            string voice = CurrentSource.Voice;
            // The file name changes each month, so a sample is downloaded again at most once per
            // month per voice.
            string dest = System.IO.Path.Combine(App.TempDir, "textToVoiceListen", DateTime.Now.ToString("yyyyMM") + "_" + voice + ".mp3");
            if (File.Exists(dest) && voice != "")
            {
                ListeningAudio(dest);
            }
            // 若不存在，查询匹配到的音色试听
            else
            {
                string text = ConvertText.Trim();
                if (text.Count() > 10)
                {
                    text = text.Substring(0, 10);
                }
                // As in Listening2, at most the first 10 chars of the trimmed text go to the
                // search.
                string str = TextLanguageOperate.SearchVoiceJson(VipInfo.ApiToken, CurrentSource.IsMan ? "male" : "female", CurrentSource.Language, text);
                VoiceData[] voiceDatas = JsonConvert.DeserializeObject<VoiceListData>(str)?.items;
                if (voiceDatas != null)
                {
                    VoiceData vData = voiceDatas.FirstOrDefault();
                    string fileUrl = vData.url;
                    // The folder is created before the download writes into it.
                    string dirPath = System.IO.Path.Combine(App.TempDir, "textToVoiceListen");
                    if (!System.IO.Directory.Exists(dirPath))
                    {
                        System.IO.Directory.CreateDirectory(dirPath);
                    }
                    // The cache name uses the voice that the search returned, which can differ
                    // from the selected entry's voice.
                    dest = System.IO.Path.Combine(dirPath, DateTime.Now.ToString("yyyyMM") + "_" + vData.voice + ".mp3");

                    if (File.Exists(dest) && voice != "")
                    {
                        ListeningAudio(dest);
                    }
                    else
                    {
                        CancellationToken cancellationToken = new CancellationToken();
                        ManualResetEventSlim eventFinish = new ManualResetEventSlim();
                        DateTime start = DateTime.Now;
                        try
                        {

                            EasyHttp.ProgressChangedDelegate progressCallback = (sender, args) =>
                            {
                            };
                            // Plays the file from the download thread once it exists; the waiting
                            // thread is released first.
                            EasyHttp.CompletedDelegate completedCallback = (sender, args) =>
                            {
                                if (eventFinish != null)
                                    eventFinish.Set();

                                if (File.Exists(dest))
                                {
                                    ListeningAudio(dest);
                                }
                            };
                            EasyHttp dn = new EasyHttp();
                            dn.DownloadFileAsync(fileUrl, progressCallback, completedCallback, true, dest, false, null);
                        }
                        catch
                        {
                            if (eventFinish != null)
                                eventFinish.Set();
                        }

                        // Blocks the caller until the download completes or fails to start.
                        eventFinish.Wait(cancellationToken);
                        eventFinish.Dispose();
                        eventFinish = null;

                    }
                }
            }

        }

        /// <summary>
        /// Wraps the file in DescriptionVideo and builds a video or audio track item from its
        /// detected media type, then hands that to the player service for preview.
        /// </summary>
        public void ListeningAudio(string flie)
        {
            DescriptionVideo videoListen = new DescriptionVideo(flie);
            TrackItem si = null;
            if (videoListen.MediaType == MediaType.Video)
            {
                si = new VideoItem(videoListen);
            }
            else
            {
                si = new AudioItem(videoListen);
            }
            PlayerService.Preview(si, true);
        }
        private void ConvertCommandImpl(object obj)
        {

        }

        /// <summary>
        /// LimitExport gates previews as it does exports; Listening2 then runs on a worker because
        /// it blocks while polling.
        /// </summary>
        private void listeningCommandImpl(object obj)
        {
            if (!LimitExport())
            {
                return;
            }
            Task.Factory.StartNew(() => { Listening2(); });
        }

        private void ImportDocumentCommandImpl(object obj)
        {
            // Only the first chosen path is used; cancelling the dialog yields null or empty and
            // leaves the text unchanged.
            string docName = OpenVideoFileDialog(false).FirstOrDefault();
            if (string.IsNullOrEmpty(docName))
            {
                return;
            }
            StringBuilder sb = new StringBuilder();
            try
            {
                using (StreamReader sReader = new StreamReader(docName))
                {
                    string str;
                    // The file is read line by line and rebuilt with AppendLine, so every line,
                    // including the last, ends with a newline. A read error is logged and shown,
                    // and the text already in the box stays.
                    while ((str = sReader.ReadLine()) != null)
                        sb.AppendLine(str);
                }
            }
            catch (Exception e)
            {
                log.Error(e);
                ImportFileFail();
                return;
            }

            // Assigning the property runs the ConvertText case, which updates CanConvert,
            // CanListening and the count.
            ConvertText = sb.ToString();
        }
        /// <summary>
        /// Export steps in order: base checks, the LimitExport gate, text truncation, a points
        /// check for non-source entries, output path selection, then conversion. Each failing step
        /// returns false. Once ExportConvert returns the result is true, and ExportConvert reports
        /// success or failure itself.
        /// </summary>
        protected override async Task<bool> ExportCommandImpl()
        {
            if (!await base.ExportCommandImpl())
            {
                return false;
            }
            if (!LimitExport())
            {
                return false;
            }
   
            int textCount = ConvertText.Trim().Count();
            string text = ConvertText.Trim();
            if (textCount > 30000)
            {
                // Sends at most the first 30000 chars of the trimmed text; 30001 chars become
                // 30000.
                text = text.Substring(0, 30000);
            }

            // Only a chosen language entry costs points; the source entry goes straight to
            // conversion.
            if (CurrentSource.Key != "source")
            {
                bool result = await TextAudioConvertlimit(textCount);
                if (!result)
                {
                    return false;
                }
            }




            
            IsUpload = false;
            // The default name is the localized title, a dash and a yyyyMMdd-HHmmss stamp with
            // .mp3 in OutputDir. SetOutputFilePath may change it, or return empty to abort.
            string outPath = Path.Combine(OutputDir, Localization.Localization.Get("AITextToVoice") + "-" + DateTime.Now.ToString("yyyyMMdd-HHmmss") + ".mp3");

            outPath = SetOutputFilePath(outPath);
            if (string.IsNullOrEmpty(outPath)) return false;
            ExportConvert(text, outPath);

            return true;
        }

        /// <summary>
        /// Resolves a voice, then shows a progress dialog whose start action creates the synthesis
        /// task, polls it and downloads the mp3 to outPath. The dialog's close check lets the user
        /// cancel. The flags isFinish, cancel and isSuccess are shared between the worker, the
        /// callbacks and the result messages at the end.
        /// </summary>
        public void ExportConvert(string text, string outPath)
        {
            string voice = CurrentSource.Voice;
            // The same voice search as preview, using the first 10 chars of the text to export,
            // and also requiring at least one result.
            if (voice == "")
            {
                string tempText = text;
                if (tempText.Count() > 10)
                {
                    tempText = tempText.Substring(0, 10);
                }
                string str = TextLanguageOperate.SearchVoiceJson(VipInfo.ApiToken, CurrentSource.IsMan ? "male" : "female", CurrentSource.Language, tempText);
                VoiceData[] voiceDatas = JsonConvert.DeserializeObject<VoiceListData>(str)?.items;
                if (voiceDatas != null && voiceDatas.Count() > 0)
                {
                    VoiceData vData = voiceDatas.FirstOrDefault();
                    voice = vData.voice;
                }
            }
            // With no voice the export ends with no dialog or message.
            if (voice == "")
            {
                return;
            }
           
            string tipTitle = Localization.Localization.Get("convert");
            bool isFinish = false;
            bool cancel = false;
            bool isSuccess = false;
            CancellationToken cancellationToken = new CancellationToken();
            // One progress object feeds the dialog: 0..70 covers the task and 70..100 covers the
            // download.
            OperateProgress convertProgress = new OperateProgress();
            MessageDialogHelper.ShowProcess(
               convertProgress,
                o =>
                {
                    // The work runs on a worker so the dialog stays responsive; each path that
                    // ends early closes the dialog through the dispatcher.
                    Task.Factory.StartNew(() =>
                    {

                        // 创建转换任务
                        string str = TextLanguageOperate.CreateVoiceTask(VipInfo.ApiToken, text, voice, false);

                        TextToAudioTask textToAudioTask = JsonConvert.DeserializeObject<TextToAudioTask>(str);

                        // An unparsable create reply closes the dialog at once; isSuccess stays
                        // false, so the fail message is shown.
                        if (textToAudioTask == null)
                        {
                            Application.Current.Dispatcher.Invoke(() =>
                            {
                                o.CloseCommand.Execute(null);
                            });
                            return;
                        }
                        string taskId = textToAudioTask.task_id;
                        string fileUrl = "";
                        TextToAudioTaskInfo textToAudioTaskInfo = new TextToAudioTaskInfo();
                        // 循环查询任务状态
                        string strVoiceTaskQuery = "";
                        Random rnd = new Random();
                        // Poll at most once a second until the task reports 100, which jumps the
                        // bar to 70 and ends the loop, or until the user cancels the dialog. The bar
                        // is capped at 70 for the task phase and the download fills 70..100.
                        while (!isCancel && !cancel && !String.IsNullOrEmpty(textToAudioTask.task_id) && convertProgress.Progress < 70)
                        {

                            strVoiceTaskQuery = TextLanguageOperate.VoiceTaskQuery(VipInfo.ApiToken, taskId);
                            textToAudioTaskInfo = JsonConvert.DeserializeObject<TextToAudioTaskInfo>(strVoiceTaskQuery);
                            if (textToAudioTaskInfo != null)
                            {
                                if ((textToAudioTaskInfo.progress) == 100)
                                {
                                    convertProgress.Progress = 70;
                                }
                                else
                                {
                                    // While the task runs the bar creeps by 1 or 2 each second
                                    // (Next(1, 3)) but stops once it reaches 65. From 64 a step of
                                    // 2 gives 66, and it then holds until the task finishes.
                                    if (convertProgress.Progress < 65)
                                    {
                                        convertProgress.Progress = convertProgress.Progress + rnd.Next(1, 3);
                                    }
                                }
                            }

                            Thread.Sleep(1000);
                        }
                        if (textToAudioTaskInfo != null && textToAudioTaskInfo.progress == 100)
                        {
                            fileUrl = textToAudioTaskInfo.file;
                        }
                        // A cancel confirmed in the close check ends here, before any download
                        // starts.
                        if (cancel)
                        {
                            Application.Current.Dispatcher.Invoke(() => o.CloseCommand.Execute(null));
                            return;
                        }


                        //下载
                        ManualResetEventSlim eventFinish = new ManualResetEventSlim();
                        try
                        {

                            EasyHttp.ProgressChangedDelegate progressCallback = (sender, args) =>
                            {
                                // Maps download percent onto 70..100: 50% gives 85 and 100% gives
                                // 100.
                                convertProgress.Progress = (int)(args.ProgressPercentage * 0.3 + 70);
                            };
                            // Marks the run finished so the close check allows closing. Success
                            // means the output file exists.
                            EasyHttp.CompletedDelegate completedCallback = (sender, args) =>
                            {
                                if (eventFinish != null)
                                    eventFinish.Set();
                                convertProgress.Progress = 100;
                                isFinish = true;
                                isSuccess = File.Exists(outPath);
                                Application.Current.Dispatcher.Invoke(() => o.CloseCommand.Execute(null));
                            };
                            EasyHttp dn = new EasyHttp();
                            dn.DownloadFileAsync(fileUrl, progressCallback, completedCallback, true, outPath, false, null);
                        }
                        catch
                        {
                            if (eventFinish != null)
                                eventFinish.Set();
                        }

                        eventFinish.Wait(cancellationToken);
                        eventFinish.Dispose();
                        eventFinish = null;

                    });

                },
                () =>
                {

                    // The close check returns true to let the dialog close. A close request
                    // mid-run asks for confirmation; cancel becomes true only if the user
                    // confirms, and that value decides the close.
                    if (convertProgress.Progress < 100 && !isFinish && !cancel)
                    {
                        WpsBehaviorHelper.VideotoolsPageButton("click", "loading", "cancel");
                        cancel = false;
                        // The confirm callback sets cancel, which the polling loop also reads to
                        // stop.
                        MessageDialogHelper.ShowCancel(() => { return cancel = true; }, tipTitle);
                        return cancel;
                    }
                    return true;
                },
               tipTitle ?? ""
            );

            // A cancelled run shows no result message; otherwise the file's existence, recorded in
            // isSuccess, picks between the success and failure dialogs.
            if (!cancel)
            {
                if (isSuccess)
                {
                    // The success dialog's action opens the folder containing outPath.
                    MessageDialogHelper.ShowSuccess(
                        tipTitle ?? "",
                        () =>
                        {

                            WpsBehaviorHelper.VideotoolsPageButton("click", "done", "openfile");
                            FileDirectoryHelper.OpenDirectory(null, outPath);
                            return true;
                        },
                        Localization.Localization.Get("ClickFileTip2")
                        );
                }
                else
                {
                    MessageDialogHelper.ShowFail(tipTitle + "'", Localization.Localization.Get("FailedRenew"));
                }
            }
        }

        /// <summary>
        /// Decides whether the signed-in account may convert wordCount characters. If needed it
        /// asks the user to log in, refreshes the account info, checks the points and then asks for
        /// confirmation. It returns true only when the points suffice and the user chooses to
        /// continue.
        /// </summary>
        public async Task<bool> TextAudioConvertlimit(int wordCount)
        {
            // Shows the login window once; if the user is still not logged in afterwards, the
            // method returns false.
            if (!VipInfo.IsLogin)
            {
                Passport.Instance.ShowLoginWindow();
            }


            // Refreshes so the points check below uses current balances.
            if (VipInfo.IsLogin)
            {
                await VipInfo.RefreshActiveInfo();
            }
            else
            {
                return false;
            }

            // 账户点数是否足够
            if (VipInfo.IsLogin)
            {
                int reccloudPoints = 0;
                if (VipInfo.RecCloudAccountInfo != null && VipInfo.RecCloudAccountInfo.Points != null)
                {
                    // Usable points are the permanent and bonus balances added together; missing
                    // account or points data counts as 0.
                    reccloudPoints = VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus;
                }
                else
                {
                    reccloudPoints = 0;
                }
                log.Info(string.Format("TextAudioConvertlimit，reccloudPoints:{0}，wordCount：{1}", reccloudPoints, wordCount));

                // 计算需要的字数
                long sumWordCount = reccloudPoints * 500;
                // Each point covers 500 chars: 3 points give 1500, so a 1600-char text is refused
                // and a 1500-char text passes.
                if (sumWordCount < wordCount)
                {
                    // Offers a purchase; whatever the user does, the method returns false here, so
                    // the export has to be started again after buying.
                    bool useResult = MessageDialogHelper.ShowCancel("", Localization.Localization.Get("PointsLackTip") + "\n" + string.Format(Localization.Localization.Get("RemainingPoints"), reccloudPoints), Localization.Localization.Get("Buy"), () => VipInfo.DoPurchase("AI")
                       );
                    if (useResult)
                    {
                        // 刷新当前激活状态
                        await VipInfo.RefreshActiveInfo();
                    }
                    return false;
                }

                // 对话框显示剩余点数，是否继续转换
                string title = Localization.Localization.Get("AITextToVoice");
                // The confirmation shows the 500-chars-per-point rate and the remaining points;
                // the user's choice is returned.
                bool result = MessageDialogHelper.ShowCancel("", string.Format(Localization.Localization.Get("ConvertTextToVoiceTip"), title, 500) + "\n" + string.Format(Localization.Localization.Get("RemainingPoints"), reccloudPoints), Localization.Localization.Get("Continue"), null);
                if (result)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

    }
}
