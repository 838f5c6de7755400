/*
 * Drives the multi-speaker text-to-speech screen. Typed text goes to a server smart match that
 * returns content items mapped to characters. Each character picks a voice from per-sound-type
 * lists cached in cacheVoicesDic, and the item is then synthesized into audio. Edits to contents,
 * characters, voices or background music run SaveHistoryCommand, which cancels the pending save,
 * posts CurrentItem.Synthesis and then loads more history. A paged, filterable history list
 * reopens, renames, downloads or deletes records, and searchVersion drops pages from an outdated
 * search. Three Visibility properties switch between the input, tone and history pages, and
 * ResetData restores them and the paging state.
 */
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.CommUtilities;
using Zenvitor.LightEditorPro.Extensions;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Models.AITextToVoiceModel;
using Zenvitor.LightEditorPro.ViewModels.Operate.TextToAudioViewModel;
using GalaSoft.MvvmLight.Command;
using log4net;
using Microsoft.Win32;
using Newtonsoft.Json;
using RecCloud.CustomControl.Controls;
using RecCloud.CustomControl.Dialogs;
using RecCloud.CustomControl.GuideDialog;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Helper;
using RecCloud.WebServer.Model;
using RecCloud.WebServer.Model.AITextToVoice;
using System;
using System.IO;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.ViewModels.Operate.TextToAudioViewModel
{
    internal class MultiTextToAudioViewModel : TextToAudioViewModelBase
    {
        /// <summary>
        /// Analytics code in this class maps Type 0 to "single" and any other value to "multi", so
        /// 1 tags events as multi-speaker.
        /// </summary>
        public override int Type => 1;

        #region 历史记录相关

        /// <summary>
        /// 历史记录当前页
        /// </summary>
        private int historyCurrentPage = 1;

        /// <summary>
        /// 历史记录是否有更多
        /// </summary>
        private bool hasMore = true;

        /// <summary>
        /// ExecuteSearchCommand increments this value. LoadHistoryData captures it before its
        /// request; when the value has moved on, it drops the response and leaves IsLoading alone,
        /// so a slow page from an older filter never lands in the new list.
        /// </summary>
        private int searchVersion = 0;

        /// <summary>
        /// 是否需要重置滚动位置
        /// </summary>
        public bool shouldResetScrollPosition = false;

        /// <summary>
        /// On top of whatever the base class reports, this also reports that cancelling is needed
        /// while the history page is shown.
        /// </summary>
        public override bool NeedCancel => base.NeedCancel || TranslationRecordPageVisibility == Visibility.Visible;

        /// <summary>
        /// 智能匹配音色取消事件令牌
        /// </summary>
        private CancellationTokenSource matchCancelTokenSource;

        /// <summary>
        /// 保存取消令牌
        /// </summary>
        private CancellationTokenSource saveHistoryTokenSource;

        /// <summary>
        /// Backing field for the history page. The history button and save-skip commands show it;
        /// ResetData, NewProjectCommand and opening a record hide it.
        /// </summary>
        private Visibility translationRecordPageVisibility = Visibility.Collapsed;

        /// <summary>
        /// 确认添加角色
        /// </summary>
        public event Action OnCharacterAdded;

        /// <summary>
        /// Raised after a content item is added, merged or deleted, before OnContentChanged and the
        /// save run.
        /// </summary>
        public event Action OnTextContentsChanged;

        /// <summary>
        /// Always true here, so MultiTranslationRecordBtnCommand always goes through the login
        /// check before opening history.
        /// </summary>
        public override bool CheckLogin => true;

        /// <summary>
        /// 返回前一个页面
        /// </summary>
        public event Action OnBack;

        public Visibility TranslationRecordPageVisibility
        {
            get => translationRecordPageVisibility;
            set => Set(ref translationRecordPageVisibility, value);
        }

        private Visibility intelligentMatchingVisibility = Visibility.Collapsed;
        public Visibility IntelligentMatchingVisibility
        {
            get => intelligentMatchingVisibility;
            set => Set(ref intelligentMatchingVisibility, value);
        }

        private Visibility isIntelligentPogressVisibility = Visibility.Collapsed;
        public Visibility IsIntelligentPogressVisibility
        {
            get => isIntelligentPogressVisibility;
            set => Set(ref isIntelligentPogressVisibility, value);
        }


        /// <summary>
        /// Visible while a matched or reopened item is being edited. SaveHistoryCommand does
        /// nothing while it is collapsed, and CalculateDeductionPoints uses it to choose between
        /// equity2 and equity.
        /// </summary>
        private Visibility multiplayerTonePage = Visibility.Collapsed;
        public Visibility MultiplayerTonePage
        {
            get => multiplayerTonePage;
            set => Set(ref multiplayerTonePage, value);
        }

        private MultiTextToVoiceItem currentItem;
        /// <summary>
        /// 当前编辑项
        /// </summary>
        public MultiTextToVoiceItem CurrentItem
        {
            get => currentItem;
            // Moves the CollectionChanged subscription from the old item's Contents to the new
            // one, so only the shown item updates the delete button. The old handler is removed
            // before Set so it does not stay attached. A non-null item also starts a
            // fire-and-forget reload of sound types for its language and refreshes the free-tip
            // state. UpdateShowDeleteButton runs for null as well, which turns the button flag
            // off.
            set
            {
                if (currentItem?.Contents is INotifyCollectionChanged oldNotify)
                {
                    oldNotify.CollectionChanged -= OnContentsChanged;
                }

                Set(ref currentItem, value);

                if (value != null)
                {
                    _ = UpdateSoundTypesAsync(currentItem.Language);
                    OnContentChanged();

                    if (value.Contents is INotifyCollectionChanged newNotify)
                    {
                        newNotify.CollectionChanged += OnContentsChanged;
                    }
                }

                UpdateShowDeleteButton();
            }
        }

        /// <summary>
        /// 更新状态
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnContentsChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            UpdateShowDeleteButton();
        }

        private int selectedSoundTypeIndex;
        /// <summary>
        /// 音色分类选择项
        /// </summary>
        public int SelectedSoundTypeIndex
        {
            get => selectedSoundTypeIndex;
            // The value must be a valid index into SoundTypeItems, because the setter indexes the
            // list directly. Each change starts a fire-and-forget voice list load for that type in
            // the app's language code, and that load then reselects the popup character's voice.
            set
            {
                Set(ref selectedSoundTypeIndex, value);

                _ = UpdateVoiceItems(SoundTypeItems[value], Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language));
            }
        }

        private int selectedVoiceIndex;
        /// <summary>
        /// 音色选择项
        /// </summary>
        public int SelectedVoiceIndex
        {
            get => selectedVoiceIndex;
            set
            {
                Set(ref selectedVoiceIndex, value);
                // A value of -1, which MatchVoice produces when the character's voice is not in
                // the list, leaves the character untouched. Otherwise playback stops, every
                // audition flag is cleared, and the chosen voice is written to the open character
                // and saved.
                if (value > -1)
                {
                    Stop();

                    foreach (var item in VoicesItems)
                    {
                        item.ItemAuditionIsPlay = false;
                    }

                    if (DisplayCharacterItem != null)
                    {
                        DisplayCharacterItem.Voice = VoicesItems[value].voice;
                        SaveHistoryCommand.Execute(null);
                    }
                }
            }
        }

        /// <summary>
        /// The character whose voice popup is open, or null when no popup is open; while it is
        /// null, voice selections change no character.
        /// </summary>
        private CharacterItem displayCharacterItem;
        /// <summary>
        /// 当前操作的对象
        /// </summary>
        public CharacterItem DisplayCharacterItem
        {
            get => displayCharacterItem;
            set => Set(ref displayCharacterItem, value);
        }

        private bool characterPopupIsOpen = false;
        /// <summary>
        /// 角色音色配置框
        /// </summary>
        public bool CharacterPopupIsOpen
        {
            get => characterPopupIsOpen;
            set
            {
                Set(ref characterPopupIsOpen, value);

                // Closing the popup clears DisplayCharacterItem so later voice list loads and
                // index changes no longer write into that character, and it stops any audition.
                if (value == false)
                {
                    DisplayCharacterItem = null;
                    Stop();
                }
            }
        }

        private ObservableCollection<ItemHistoryData> historyItems = new ObservableCollection<ItemHistoryData>();
        /// <summary>
        /// 历史记录
        /// </summary>
        public ObservableCollection<ItemHistoryData> HistoryItems
        {
            get => historyItems;
            set => Set(ref historyItems, value);
        }


        private ItemHistoryData itemHistory;
        public ItemHistoryData ItemHistory
        {
            get => itemHistory;
            set => Set(ref itemHistory, value);
        }

        private ObservableCollection<VoicesItem> allVoices;
        public ObservableCollection<VoicesItem> AllVoices
        {
            get => allVoices;
            set => Set(ref allVoices, value);
        }

       

        /// <summary>
        /// Voice lists keyed by sound type. UpdateVoiceItems replaces the entry for each type it
        /// loads, and AfterUpdateSoundTypes clears the whole cache when the type list changes.
        /// </summary>
        private Dictionary<string, ObservableCollection<VoicesItem>> cacheVoicesDic = new Dictionary<string, ObservableCollection<VoicesItem>>();
        private string recordFilterText;
        private bool isLoading;

        public string RecordFilterText
        {
            get => recordFilterText;
            // Only an empty or whitespace filter reruns the search at once, returning to the
            // unfiltered list; a non-empty filter waits for SearchCommand. ResetData goes through
            // this path when it sets the filter to empty.
            set
            {
                Set(ref recordFilterText, value);

                if (string.IsNullOrWhiteSpace(value))
                {
                    ExecuteSearchCommand();
                }
            }
        }

        public bool IsLoading
        {
            get => isLoading;
            set
            {
                Set(ref isLoading, value);
            }
        }

        private bool hasRecordSelected = false;
        public bool HasRecordSelected
        {
            get => hasRecordSelected;
            set => Set(ref hasRecordSelected, value);
        }

        private int recordSelectedCount = 0;
        public int RecordSelectedCount
        {
            get => recordSelectedCount;
            set
            {
                Set(ref recordSelectedCount, value);
                // HasRecordSelected follows the count, so it is true whenever at least one record
                // is ticked.
                HasRecordSelected = value > 0;
            }
        }

        private RelayCommand<VoicesItem> multiCollectIconCheckCommand = null;
        /// <summary>
        /// 收藏单个配音
        /// </summary>
        public RelayCommand<VoicesItem> MultiCollectIconCheckCommand => multiCollectIconCheckCommand ?? (
            new RelayCommand<VoicesItem>(async (item) =>
            {
                // Posts the voice as a favorite with type 1. Only a 200 status with the message
                // "success" reloads the current sound type's voice list so the list reflects the
                // change; any other answer leaves the list as it is.
                var collectResult = await AITextToAudioProcess.PostFavorites(type: 1, item.id);

                if (collectResult.status == 200 && collectResult.message == "success")
                {
                    await UpdateVoiceItems(SoundTypeItems[SelectedSoundTypeIndex], Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language));
                }
            }));

        private RelayCommand<object> popupRecordDeleteCommand = null;
        /// <summary>
        /// 删除记录或取消选中
        /// </summary>
        public RelayCommand<object> PopupRecordDeleteCommand => popupRecordDeleteCommand ?? (
            new RelayCommand<object>((object args) =>
            {
                // A null argument counts as 0. A value of 0 deletes the ticked records through
                // DeleteRecordCommand, which then asks for confirmation, and does nothing when
                // none are ticked. A value of 1 unticks every record and recounts. Other values
                // are ignored.
                int type = Convert.ToInt32(args ?? 0);
                switch (type)
                {
                    case 0:
                        var selectedHistoryItems = HistoryItems.Where(o => o.IsSelected).ToList();

                        if (selectedHistoryItems.Count > 0)
                        {
                            DeleteRecordCommand?.Execute(null);
                        }
                        break;
                    case 1:
                        HistoryItems.Where(i => i.IsSelected).ToList().ForEach(i => i.IsSelected = false);
                        RecordSelectedCount = HistoryItems.Count(i => i.IsSelected);
                        break;
                    default:
                        break;
                }
            }));

        private RelayCommand<object> deleteRecordCommand = null;

        /// <summary>
        /// 批量删除记录
        /// </summary>
        public RelayCommand<object> DeleteRecordCommand => deleteRecordCommand ?? (
            new RelayCommand<object>(async obj =>
            {
                var dic = new Dictionary<string, string>()
                    {
                      {"mode","multi" },
                      {"event_name","button_click" },
                      { "button_name","click_delete_record"},
                      {"page_name",Id}
                    };
                BehaviorStatistics.RealTimeSetDataNew(dic);
                List<string> idsToDelete;

                // An ItemHistoryData argument deletes just that record. A null argument deletes
                // every ticked record in one request; for example, three ticked rows give three
                // task ids.
                if (obj != null)
                {
                    ItemHistoryData individualRecord = obj as ItemHistoryData;
                    idsToDelete = new List<string> { individualRecord.task_id };
                }
                else
                {
                    // 删除选中记录
                    idsToDelete = HistoryItems.Where(o => o.IsSelected).Select(o => o.task_id).ToList();
                }

                // Nothing is sent unless the user confirms. Local rows are removed only after the
                // server reports success, and the ticked count is recomputed after each removal,
                // for single and batch deletes alike.
                if (MessageDialogHelper.Show(DialogType.Cancel, LangEx.Get("Tips"), LangEx.Get("DeleteTip"), LangEx.Get("OK")))
                {
                    try
                    {
                        var isItemsuccess = await AITextToAudioProcess.DeleteMultiItemHistroy(idsToDelete);
                        if (isItemsuccess)
                        {
                            idsToDelete.ForEach(taskId =>
                            {
                                var itemToRemove = HistoryItems.FirstOrDefault(p => p.task_id == taskId);
                                if (itemToRemove != null)
                                {
                                    HistoryItems.Remove(itemToRemove);
                                }
                                RecordSelectedCount = HistoryItems.Count(o => o.IsSelected);
                            });
                        }
                    }
                    catch (Exception ex)
                    {
                        // Only web server errors are reported to analytics and logged; other
                        // exceptions end the command without a message.
                        if (ex is WebServerException)
                        {
                            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                            log.Error("delete item error", ex);
                        }
                    }
                }
            }));

        /// <summary>
        /// 更新计数
        /// </summary>
        private void UpdateSelectionCount()
        {
            // Counts ticked records, or 0 when the list is null.
            RecordSelectedCount = HistoryItems?.Count(i => i.IsSelected) ?? 0;
            HasRecordSelected = RecordSelectedCount > 0;
        }
        private RelayCommand<ItemHistoryData> recordCheckCommand = null;
        /// <summary>
        /// 记录选中
        /// </summary>
        public RelayCommand<ItemHistoryData> RecordCheckCommand => recordCheckCommand ?? (
            new RelayCommand<ItemHistoryData>(item =>
            {
                if (item != null)
                {
                    // Toggles the tick, then recounts from the whole list instead of adjusting the
                    // count by one.
                    item.IsSelected = !item.IsSelected;
                    UpdateSelectionCount();
                }
            }));

        private RelayCommand<object> addNextCommand = null;
        /// <summary>
        /// 在当前内容后边添加一项
        /// </summary>
        public RelayCommand<object> AddNextCommand => addNextCommand ?? (
            new RelayCommand<object>(parameter =>
            {
                // Uses the content item passed from the view and falls back to the selected item;
                // with neither, nothing happens.
                var currentContent = parameter as ContentItem ?? CurrentItem.SelectedContentItem;

                if (currentContent == null)
                    return;

                // The copy keeps the text, merge flag and mapped character of the original.
                var newContent = new ContentItem
                {
                    Content = currentContent.Content,
                    MergeIsEnabled = currentContent.MergeIsEnabled,
                    MapCharacter = currentContent.MapCharacter
                };

                int currentIndex = CurrentItem.Contents.IndexOf(currentContent);
                // Inserts right after the original when it has a successor, otherwise appends.
                // Example: in [A, B, C], copying B (index 1) inserts at 2. Copying C (index 2, the
                // last) appends, which is the same position. An item not found (-1) is also
                // appended at the end.
                if (currentIndex >= 0 && currentIndex < CurrentItem.Contents.Count - 1)
                {
                    CurrentItem.Contents.Insert(currentIndex + 1, newContent);
                }
                else
                {
                    CurrentItem.Contents.Add(newContent);
                }
                OnTextContentsChanged?.Invoke();
                OnContentChanged();

                SaveHistoryCommand.Execute(null);
            }));

        private RelayCommand<object> mergeNextCommand = null;
        /// <summary>
        /// 合并下一条内容
        /// </summary>
        public RelayCommand<object> MergeNextCommand => mergeNextCommand ?? (
            new RelayCommand<object>(parameter =>
            {
                var currentContent = parameter as ContentItem ?? CurrentItem.SelectedContentItem;
                if (currentContent == null)
                    return;

                int currentIndex = CurrentItem.Contents.IndexOf(currentContent);
                // A following item is needed, so the index must be between 0 and Count - 2.
                // Example: merging A in [A, B, C] sets A's text to "A", a newline and "B", and
                // leaves [A, C].
                if (currentIndex < 0 || currentIndex >= CurrentItem.Contents.Count - 1)
                    return;

                var nextContent = CurrentItem.Contents[currentIndex + 1];
                currentContent.Content += Environment.NewLine + nextContent.Content;

                CurrentItem.Contents.RemoveAt(currentIndex + 1);

                OnTextContentsChanged?.Invoke();
                OnContentChanged();

                SaveHistoryCommand.Execute(null);
            }));

        private bool showDeleteButton;
        public bool ShowDeleteButton
        {
            get => showDeleteButton;
            set => Set(ref showDeleteButton, value);
        }

        private void UpdateShowDeleteButton()
        {
            // True only for exactly one content item. A null item or null Contents does not
            // compare equal to 1, so it gives false.
            ShowDeleteButton = CurrentItem?.Contents?.Count == 1;
        }

        private RelayCommand<object> contentDeleteCommand = null;
        /// <summary>
        /// 删除内容项
        /// </summary>
        public RelayCommand<object> ContentDeleteCommand => contentDeleteCommand ?? (
            new RelayCommand<object>(parameter =>
            {
                // The last remaining content item is never removed.
                if (CurrentItem.Contents.Count <= 1)
                    return;

                Mouse.OverrideCursor = Cursors.Hand;

                // The confirmation is skipped once the user has ticked the option stored in
                // AppSettings.IsContentDelChecked. The dialog's second result saves that tick, and
                // a first result of false cancels the delete.
                if (!AppSettings.IsContentDelChecked)
                {
                    var delWarningMsg = LangEx.Get("DeleteRecordTip2") + "\n";
                    var deleteResult = MessageDialogHelper.ShowCancelWithCheck(
                        LangEx.Get("Tips"),
                        delWarningMsg,
                        LangEx.Get("NotAnyMore"),
                       null,
                        null,
                        550,
                        AppSettings.IsContentDelChecked
                        );

                    if (!deleteResult.Item1)
                        return;

                    AppSettings.IsContentDelChecked = deleteResult.Item2;
                }

                var currentContent = parameter as ContentItem ?? CurrentItem.SelectedContentItem;
                if (currentContent == null)
                    return;

                int currentIndex = CurrentItem.Contents.IndexOf(currentContent);
                if (currentIndex < 0)
                    return;

                CurrentItem.Contents.RemoveAt(currentIndex);

                // Selection moves to the item that slid into the deleted slot, or to the new last
                // item when the deleted one was last. Example: deleting C at index 2 from [A, B,
                // C] leaves two items; 2 >= 2, so B is selected. Deleting A selects B at index 0.
                if (CurrentItem.Contents.Count > 0)
                {
                    if (currentIndex >= CurrentItem.Contents.Count)
                    {
                        CurrentItem.SelectedContentItem = CurrentItem.Contents.Last();
                    }
                    else
                    {
                        CurrentItem.SelectedContentItem = CurrentItem.Contents[currentIndex];
                    }
                }
                else
                {
                    CurrentItem.SelectedContentItem = null;
                }

                OnTextContentsChanged?.Invoke();
                OnContentChanged();

                SaveHistoryCommand.Execute(null);
            }));

        private RelayCommand<ItemHistoryData> downItemCommand = null;
        public RelayCommand<ItemHistoryData> DownItemCommand => downItemCommand ?? (
            new RelayCommand<ItemHistoryData>(async (args) =>
            {
                var dic = new Dictionary<string, string>()
                    {
                      {"mode","multi" },
                      {"event_name","button_click" },
                      { "button_name","click_download_from_task"},
                      {"page_name",Id}
                    };
                BehaviorStatistics.RealTimeSetDataNew(dic);
                // The suggested file name is the record title passed through MakeValidFileName,
                // with .mp3 as the default extension.
                SaveFileDialog saveFileDialog = new SaveFileDialog
                {
                    FileName = MakeValidFileName(args.title),
                    DefaultExt = ".mp3",
                    Filter = "Audio Files|*.mp3|All Files|*.*"
                };

                if (saveFileDialog.ShowDialog() == true)
                {
                    // The chosen path is stored in OutputPath and stays there after the download.
                    OutputPath = saveFileDialog.FileName;

                    try
                    {
                        // The remote audio is streamed straight into the file, and FileMode.Create
                        // overwrites an existing file. A failure is logged, sent to analytics when
                        // it is a web server error, and no success prompt is shown.
                        using (var downloadStream = await HttpHelper.Download(args.url))
                        {
                            using (var fileStream = new FileStream(OutputPath, FileMode.Create, FileAccess.Write))
                            {
                                await downloadStream.CopyToAsync(fileStream);
                            }
                        }
                        this.WarningPrompt(Zenvitor.CommUtilities.Native.Lang.Get("DownloadSuccessfulTip", false, false));
                        log.Info("The file has been downloaded to: " + OutputPath);
                    }
                    catch (Exception ex)
                    {
                        if (ex is WebServerException)
                        {
                            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                        }
                        log.Error("download item error", ex);
                    }
                }
                else
                {
                    log.Info("Save operation was canceled by the user.");
                }

            }));

        private RelayCommand<ItemHistoryData> itemClickCommand = null;
        /// <summary>
        /// 加载历史记录翻译数据
        /// </summary>
        public RelayCommand<ItemHistoryData> ItemClickCommand => itemClickCommand ?? (
            new RelayCommand<ItemHistoryData>((async (itemData) =>
            {
                var dic = new Dictionary<string, string>()
                    {
                      {"mode",this.Type==0?"single":"multi" },
                      {"event_name","button_click" },
                      { "button_name","click_view_record"},
                      {"page_name",Id}
                    };
                BehaviorStatistics.RealTimeSetDataNew(dic);
                if (itemData != null)
                {
                    fileLoad = new FileLoadDialog();
                    fileLoad.ShowLoadingDialog(LangEx.Get("Exporting"), false);
                    // Tracks whether the loading dialog was already closed on the success path.
                    // The finally block then closes it exactly once, including after a non-200
                    // status or an exception.
                    bool loadClosed = false;
                    try
                    {
                        var resultData = await AITextToAudioProcess.GetMultipleMatchSpeechResult(task_id: itemData.task_id);
                        if (resultData.status == 200)
                        {
                            // Builds a fresh item from the server result. The CurrentItem setter
                            // moves the collection subscription and reloads sound types for its
                            // language.
                            CurrentItem = new MultiTextToVoiceItem(resultData.data);
                            IsStartConversionEnabled = true;

                            // When the record has background music, its URL, volume and title are
                            // copied into the synthesis parameters and the list entry with the
                            // same title is selected. A title not in the list is selected through
                            // a temporary BackgroundMusic built from the record. Without a title,
                            // the entry with id 0 is selected.
                            if (!string.IsNullOrEmpty(CurrentItem.BackgroundMusic.title))
                            {
                                BackgroundMusic tempBackgroundMusic = new BackgroundMusic
                                {
                                    title = CurrentItem.BackgroundMusic.title,
                                    url = CurrentItem.BackgroundMusic.url,
                                    oss_uri = CurrentItem.BackgroundMusic.url,
                                    SelectedText = CurrentItem.BackgroundMusic.title
                                };
                                CurrentItem.Synthesis.background_music = new BackgroundMusicParams()
                                {
                                    Url = CurrentItem.BackgroundMusic.url,
                                    Volume = CurrentItem.BackgroundMusic.ItemVolume,
                                    Title = CurrentItem.BackgroundMusic.title
                                };

                                var matchingItem = BackgroundMusicItems.FirstOrDefault(b => b.title == tempBackgroundMusic.title);
                                if (matchingItem != null)
                                {
                                    SelectedBackgroundMusicItem = matchingItem;
                                }
                                else
                                {
                                    // Clearing first makes the next assignment a change from null
                                    // to the new item.
                                    SelectedBackgroundMusicItem = null;
                                    SelectedBackgroundMusicItem = tempBackgroundMusic;
                                }
                            }
                            else
                            {
                                SelectedBackgroundMusicItem = BackgroundMusicItems.FirstOrDefault(b => b.id == 0);
                            }

                            fileLoad.Close();
                            loadClosed = true;

                            // Switches from the history page to the tone page before
                            // OnContentChanged recomputes the free tip.
                            TranslationRecordPageVisibility = Visibility.Collapsed;
                            MultiplayerTonePage = Visibility.Visible;

                            OnContentChanged();

                            // A record that already has an audio file is handled as a finished
                            // conversion. The title gets the "reccloud-" prefix, and the player is
                            // shown after the result is handled.
                            if (!string.IsNullOrEmpty(resultData.data.file))
                            {
                                TitleName = "reccloud-" + itemData.title;
                                await HandleSuccessfulConversionAsync(resultData.data);

                                IsPlayerVisibility = Visibility.Visible;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        if (ex is WebServerException)
                        {
                            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                        }
                        log.Error("load history item error", ex);
                    }
                    finally
                    {
                        if (!loadClosed)
                        {
                            fileLoad.Close();
                        }
                    }
                }
            })));

        private RelayCommand<ItemHistoryData> itemUpdateCommand = null;
        /// <summary>
        /// 修改标题
        /// </summary>
        public RelayCommand<ItemHistoryData> ItemUpdateCommand => itemUpdateCommand ?? (
            new RelayCommand<ItemHistoryData>(async (args) =>
            {
                if (args != null)
                {
                    // A non-empty title is sent to the server and becomes the fallback. An emptied
                    // title is reverted to the last saved one without a request.
                    if (!string.IsNullOrEmpty(args.title))
                    {
                        var updateData = await AITextToAudioProcess.GetUpdateData(args.task_id, args.title);

                        args.lastTitle = args.title;
                    }
                    else
                    {
                        args.title = args.lastTitle;
                    }
                }
            }));

        private RelayCommand<CharacterItem> listeningCharacterItemPlayCommand = null;
        public RelayCommand<CharacterItem> ListeningCharacterItemPlayCommand => listeningCharacterItemPlayCommand ?? (
           listeningCharacterItemPlayCommand = new RelayCommand<CharacterItem>(args =>
           {
               // Looks the character's voice up in AllVoices, which holds the first sound type's
               // list, and plays it through the shared audition command.
               var voice = AllVoices.FirstOrDefault(v => v.voice.Equals(args.Voice));
               ListeningItemPlayCommand.Execute(voice);
           }));

        private AsyncRelayCommand intelligentBtnCommand = null;
        public AsyncRelayCommand IntelligentBtnCommand => intelligentBtnCommand ?? (
            intelligentBtnCommand = new AsyncRelayCommand(IntelligentMatchAsync));

        private RelayCommand backCommand = null;
        /// <summary>
        /// 返回命令
        /// </summary>
        public RelayCommand BackCommand => backCommand ?? (
            backCommand = new RelayCommand(() =>
            {
                // Resets before raising OnBack, so the view receives a cleared state.
                ResetData();
                OnBack?.Invoke();
            }));

        private RelayCommand multiTranslationRecordBtnCommand = null;
        /// <summary>
        /// 历史记录按钮命令
        /// </summary>
        public RelayCommand MultiTranslationRecordBtnCommand => multiTranslationRecordBtnCommand ?? (
            multiTranslationRecordBtnCommand = new RelayCommand(async () =>
            {
                var dic = new Dictionary<string, string>()
                    {
                      {"mode","multi" },
                      {"event_name","button_click" },
                      { "button_name","click_view_list"},
                      {"page_name",Id}
                    };
                BehaviorStatistics.RealTimeSetDataNew(dic);

                if (CheckLogin)
                {
                    // The login window may complete a login, so IsLogin is checked again
                    // afterwards. A user who is still logged out gets nothing further.
                    if (!VipInfo.IsLogin)
                    {
                        Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLoginWindow(false, false, false);
                    }

                    if (VipInfo.IsLogin)
                    {
                        // Account info is refreshed first. ResetData then hides the history page
                        // and, through the emptied filter, already starts loading page 1. The
                        // following LoadHistoryData call returns at once while that load runs. The
                        // history page is shown last.
                        await VipInfo.RefreshActiveInfo();

                        ResetData();

                        LoadHistoryData();

                        TranslationRecordPageVisibility = Visibility.Visible;
                    }

                }
            }));

        private RelayCommand addCharacterCommand = null;
        /// <summary>
        /// 添加角色
        /// </summary>
        public RelayCommand AddCharacterCommand => addCharacterCommand ?? (
            addCharacterCommand = new RelayCommand(() =>
            {
                var dic = new Dictionary<string, string>()
                    {
                      {"mode","multi" },
                      {"event_name","button_click" },
                      { "button_name","click_new_role"},
                      {"page_name",Id}
                    };
                BehaviorStatistics.RealTimeSetDataNew(dic);

                // The new character copies language, role, style, voice and break from the first
                // existing character, with rate 1 and volume 100. Validate then gives it a unique
                // numbered name before it is added.
                var defaultLangItem = CurrentItem.Characters.FirstOrDefault();

                var item = new CharacterItem()
                {
                    Character = LangEx.Get("Character"),
                    language = defaultLangItem.language,
                    Rate = 1d,
                    Volume = 100,
                    role = defaultLangItem.role,
                    style = defaultLangItem.style,
                    Voice = defaultLangItem.Voice,
                    _break = defaultLangItem._break,
                };

                Validate(item);

                CurrentItem.Characters.Add(item);

                OnCharacterAdded?.Invoke();

                SaveHistoryCommand.Execute(null);
            }));

        private RelayCommand<CharacterItem> characterTextChangedCommand = null;
        /// <summary>
        /// 角色名文本发现改变时，检查是否存在相同的角色名
        /// </summary>
        public RelayCommand<CharacterItem> CharacterTextChangedCommand => characterTextChangedCommand ?? (
            characterTextChangedCommand = new RelayCommand<CharacterItem>(args =>
            {
                // A blank or whitespace-only name is replaced by the localized default name, which
                // Validate then numbers.
                if (string.IsNullOrEmpty(args.Character) || string.IsNullOrEmpty(args.Character.Trim()))
                {
                    args.Character = LangEx.Get("Character");
                }

                Validate(args);

                SaveHistoryCommand.Execute(null);
            }));

        private RelayCommand<CharacterItem> removeCharacterCommand = null;
        /// <summary>
        /// 删除角色
        /// </summary>
        public RelayCommand<CharacterItem> RemoveCharacterCommand => removeCharacterCommand ?? (
            removeCharacterCommand = new RelayCommand<CharacterItem>(args =>
            {
                // A character still mapped by any content item is kept; only unused characters are
                // removed and saved.
                if (!CurrentItem.Contents.Any(c => c.MapCharacter.Equals(args)))
                {
                    CurrentItem.Characters.Remove(args);

                    SaveHistoryCommand.Execute(null);
                }
            }));

        private RelayCommand<CharacterItem> showCharacterPopupCommand = null;
        /// <summary>
        /// 展示角色音色配置弹窗
        /// </summary>
        public RelayCommand<CharacterItem> ShowCharacterPopupCommand => showCharacterPopupCommand ?? (
            showCharacterPopupCommand = new RelayCommand<CharacterItem>(args =>
            {
                DisplayCharacterItem = args;

                // A character without a sound type gets the first one. Setting
                // SelectedSoundTypeIndex then loads that type's voices, and UpdateVoiceItems
                // selects the character's current voice in the list before the popup opens.
                if (string.IsNullOrEmpty(DisplayCharacterItem.type))
                {
                    DisplayCharacterItem.type = SoundTypeItems.FirstOrDefault();
                }

                SelectedSoundTypeIndex = SoundTypeItems.IndexOf(DisplayCharacterItem.type);

                CharacterPopupIsOpen = true;
            }));

        private RelayCommand saveHistoryCommand = null;

        /// <summary>
        /// 保存历史记录
        /// </summary>
        public RelayCommand SaveHistoryCommand => saveHistoryCommand ?? (
            saveHistoryCommand = new RelayCommand(async () =>
            {
                // Saves only while an item is being edited on the tone page.
                if (CurrentItem == null || MultiplayerTonePage == Visibility.Collapsed)
                {
                    return;
                }

                // Cancels and disposes the previous save's token before starting a new one. During
                // rapid edits each edit starts a save, but every earlier request's token is
                // cancelled, and a TaskCanceledException from it is only written to the console.
                if (saveHistoryTokenSource != null)
                {
                    saveHistoryTokenSource.Cancel();
                    saveHistoryTokenSource.Dispose();
                    saveHistoryTokenSource = null;
                }

                saveHistoryTokenSource = new System.Threading.CancellationTokenSource();
                var token = saveHistoryTokenSource.Token;
                try
                {
                    await AITextToAudioProcess.Synthesis(CurrentItem.Synthesis, cancellationToken: token);

                    // After a successful save, LoadHistoryData runs without clearing the list. It
                    // fetches the next page while hasMore is still true and does nothing when a
                    // load is already running.
                    LoadHistoryData();

                    Console.WriteLine("保存成功");
                }
                catch (TaskCanceledException ex)
                {
                    Console.WriteLine("task canceled");
                }
                catch (WebServerException webEx)
                {
                    BehaviorStatistics.RealTimeSetDataNew(webEx.Data);
                    log.Error("save history error", webEx);
                }
                catch (Exception ex)
                {
                    log.Error("save history error", ex);
                }
            }));

        public RelayCommand SaveHistorySkipCommand => saveHistorySkipCommand ?? (
             saveHistorySkipCommand = new RelayCommand(() =>
            {
                var dic = new Dictionary<string, string>()
                    {
                      {"mode","multi" },
                      {"event_name","button_click" },
                      { "button_name","click_save"},
                      {"page_name",Id}
                    };
                BehaviorStatistics.RealTimeSetDataNew(dic);

                // The save reads CurrentItem.Synthesis and the page state before its first await,
                // so before ResetData drops CurrentItem; the screen is then reset and the history
                // page opened.
                SaveHistoryCommand.Execute(null);

                ResetData();

                TranslationRecordPageVisibility = Visibility.Visible;
            }));

        private RelayCommand saveHistorySkipCommand = null;

        /// <summary>
        /// 创建一个新项目
        /// </summary>
        private RelayCommand newProjectCommand = null;

        public RelayCommand NewProjectCommand => newProjectCommand ?? (
            newProjectCommand = new RelayCommand(() =>
            {
                var dic = new Dictionary<string, string>()
                    {
                      {"mode","multi" },
                      {"event_name","button_click" },
                      { "button_name","click_new_task"},
                      {"page_name",Id}
                    };
                BehaviorStatistics.RealTimeSetDataNew(dic);

                // Clears the current project and the input text, and leaves the history page for
                // the input page.
                ResetData();
                InputText = "";
                TranslationRecordPageVisibility = Visibility.Collapsed;
            }));

        private RelayCommand searchCommand = null;
        public RelayCommand SearchCommand => searchCommand ?? (
            searchCommand = new RelayCommand(() =>
            {
                ExecuteSearchCommand();
            }));

        protected override void OnBackgroundMusicSelected(BackgroundMusic newBackgroundMusicItem)
        {
            base.OnBackgroundMusicSelected(newBackgroundMusicItem);
            // The base class handles the selection first; the edited item is then saved with it.
            SaveHistoryCommand.Execute(null);
        }

        public override void OnContentChanged()
        {
            // The free-use tip shows only when quota remains (limit - used > 0) and the total
            // character count of all contents does not exceed limit_word_count. Example: limit 3,
            // used 1 and 800 characters with limit_word_count 1000 show the tip; used 3 hides it.
            if (equity2 != null && CurrentItem != null)
            {
                var diffVcalue = equity2.equity.limit - equity2.equity.used;
                var newValue = (diffVcalue <= 0 || CurrentItem.Contents.Sum(c => c.Content.Length) > equity2.equity.limit_word_count) ?
                                    Visibility.Collapsed : Visibility.Visible;
                IsVisibilityFreeTip2 = newValue;
            }
        }

        #endregion 历史记录相关

        /// <summary>
        /// 执行搜索命令
        /// </summary>
        private void ExecuteSearchCommand()
        {
            // Invalidates any load in flight, restarts paging at page 1, and clears IsLoading so
            // the old load cannot block the new one.
            searchVersion++;
            historyCurrentPage = 1;
            hasMore = true;
            IsLoading = false;
            HistoryItems.Clear();
            LoadHistoryData(true, RecordFilterText);
        }
        public async void LoadHistoryData(bool useRecordFilter = false, string recordFilterText = "")
        {
            // Skips while a load is running or after the last page has been fetched.
            if (IsLoading || !hasMore) return;  // 防止重复加载
            IsLoading = true;
            // The version is captured before the await so the result can be matched to the search
            // that requested it.
            int version = searchVersion;
            try
            {
                if (hasMore)
                {
                    shouldResetScrollPosition = true;
                    // 使用异步方法获取数据
                    var filterText = useRecordFilter ? recordFilterText : "";
                    // Requests page historyCurrentPage; the filter text is sent only when
                    // useRecordFilter is set, otherwise an empty name.
                    HistoryData historyResults = await AITextToAudioProcess.GetMultipleHistoryResult(page: historyCurrentPage, name: filterText);
                    // A search started during the request has changed searchVersion. This result
                    // belongs to the old search and is dropped, and IsLoading is left to the new
                    // load.
                    if (version != searchVersion) return;

                    // 过滤和排序异步加载的结果
                    var newItems = historyResults.items
                        .Where(item => !HistoryItems.Any(h => h.id.Equals(item.id)))
                        .OrderByDescending(item => item.updated_at)
                        .ToList();

                    // 确保在 UI 线程上更新 ObservableCollection
                    await Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        // Items already in the list, matched by id, were filtered out, and the
                        // rest were sorted newest first by updated_at; that order applies within
                        // this page only. Adding goes through the dispatcher because the
                        // collection is bound to the UI.
                        foreach (var item in newItems)
                        {
                            HistoryItems.Add(item);
                        }
                    });

                    // 更新分页状态
                    historyCurrentPage++;
                    // More pages remain while page * per_page is below total_count. Example: page
                    // 2, per_page 20 and total_count 45 give 40 < 45, so a third page is requested
                    // next; page 3 gives 60, which ends paging.
                    hasMore = historyResults.page * historyResults.per_page < historyResults.total_count;
                }
            }
            catch (Exception ex)
            {
                // 处理异常
                Console.WriteLine("Error occurred: " + ex.Message);
                // On an error the page counter is not advanced, so the next call requests the same
                // page again.
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
            }
            finally
            {
                // Only the load that still matches searchVersion clears IsLoading, because a newer
                // search owns the flag.
                if (version == searchVersion)
                {
                    IsLoading = false; // 重置加载标志
                }
            }
        }

        /// <summary>
        /// 字符校验
        /// </summary>
        /// <param name="args"></param>
        private void Validate(CharacterItem args)
        {
            // Makes a character name unique by appending one more than the highest number already
            // used with that base name. The localized default name is always added to the
            // comparison list.
            var voice = args.Character;
            // Other characters are found by reference comparison, so the edited item never matches
            // itself.
            var Characters = CurrentItem.Characters
                .Where(item => !(item == args))
                .Select(item => item.Character).ToList();
            Characters.Add(LangEx.Get("Character"));
            var newVoice = voice;

            // 构建正则表达式
            var regex = new Regex($@"^{Regex.Escape(voice)}(\d+)?$");

            // 存储所有匹配的数字
            List<int> numbers = Characters
                .Select(t => regex.Match(t))
                .Where(match => match.Success)
                .Select(match => match.Groups[1].Success ? int.Parse(match.Groups[1].Value) : 0)
                .ToList();

            // 检查是否还有匹配的音色
            if (!numbers.Any())
            {
                newVoice = voice;
            }
            else
            {
                // 找到最大的编号
                int maxNumber = numbers.Max();
                // Example, with D standing for the default name: for base D and others D and D2,
                // the numbers are 0, 2 and 0 (the added default), so the result is D3. A name
                // equal to the default always gets at least suffix 1. A name with no match stays
                // unchanged, and "Bob2" next to another "Bob2" becomes "Bob21", since the digits
                // are part of the base.
                newVoice = $"{voice}{maxNumber + 1}";
            }

            args.Character = newVoice;
        }

        /// <summary>
        /// 匹配音色
        /// </summary>
        /// <param name="matchSource"></param>
        private void MatchVoice(ObservableCollection<VoicesItem> matchSource)
        {
            // A voice missing from the list makes IndexOf(null) return -1, which
            // SelectedVoiceIndex ignores.
            VoicesItem matchingItem = matchSource.FirstOrDefault(v => v.voice.Equals(DisplayCharacterItem.Voice));
            this.SelectedVoiceIndex = matchSource.IndexOf(matchingItem);
        }

        /// <summary>
        /// 开始转换按钮单击前的事件
        /// </summary>
        protected override void BeforeConvert()
        {
            // Reports the conversion click with language, total character count, background music
            // volume, full text and role count. The music source is given as "local", "none" or
            // the track title.
            var dic = new Dictionary<string, string>()
                    {
                      {"mode",this.Type==0?"single":"multi" },
                      {"event_name","button_click" },
                      { "button_name","click_start_convert_text_to_speech"},
                      {"trans_lang",CurrentItem.Language },
                      { "text_count",CurrentItem.Contents.Sum(c => c.Content.Length).ToString()},
                      { "bgm_volume",SelectedBackgroundMusicItem.ItemVolume.ToString()},
                      { "text", string.Join("\n", CurrentItem.Contents.Select(c => c.Content))},
                      { "role_count",CurrentItem.Characters.Count.ToString()},
                      { "audio_bgm",SelectedBackgroundMusicItem.MusicType==BackgroundMusic.BackgroundMusicType.Local?"local":
                      SelectedBackgroundMusicItem.MusicType==BackgroundMusic.BackgroundMusicType.None?"none":SelectedBackgroundMusicItem.title},
                      {"page_name",Id }
                    };
            BehaviorStatistics.RealTimeSetDataNew(dic);
            int i = 0;
            foreach (var item in CurrentItem.Characters.Select(c => c.Voice))
            {
                dic.Add($"trans_voice{++i}", item);
            }
            base.BeforeConvert();
        }

        /// <summary>
        /// 下载单击后的事件
        /// </summary>
        protected override void AfterConvert()
        {
            // Reports the same fields as BeforeConvert under the button name
            // real_start_convert_text_to_speech, before base.AfterConvert runs.
            var dic = new Dictionary<string, string>()
                    {
                      {"mode",this.Type==0?"single":"multi" },
                      {"event_name","button_click" },
                      {"button_name","real_start_convert_text_to_speech"},
                      { "trans_lang",CurrentItem.Language },
                      { "text_count",CurrentItem.Contents.Sum(c => c.Content.Length).ToString()},
                      { "bgm_volume",SelectedBackgroundMusicItem.ItemVolume.ToString()},
                      { "text", string.Join("\n", CurrentItem.Contents.Select(c => c.Content))},
                      { "role_count",CurrentItem.Characters.Count.ToString()},
                      { "audio_bgm",SelectedBackgroundMusicItem.MusicType==BackgroundMusic.BackgroundMusicType.Local?"local":
                      SelectedBackgroundMusicItem.MusicType==BackgroundMusic.BackgroundMusicType.None?"none":SelectedBackgroundMusicItem.title},
                      {"page_name",Id }
                    };
            BehaviorStatistics.RealTimeSetDataNew(dic);
            int i = 0;
            foreach (var item in CurrentItem.Characters.Select(c => c.Voice))
            {
                dic.Add($"trans_voice{++i}", item);
            }
            base.AfterConvert();
        }

        /// <summary>
        /// 前置试听操作
        /// </summary>
        /// <param name="item"></param>
        protected override void BeforeListenItem(VoicesItem item)
        {
            base.BeforeListenItem(item);
        }

        protected override void OnBackMusicChanged()
        {
            // Keeps the edited item's background music in step with the selection, then saves.
            base.OnBackMusicChanged();

            if (CurrentItem != null)
            {
                CurrentItem.BackgroundMusic = SelectedBackgroundMusicItem;
            }

            SaveHistoryCommand.Execute(null);
        }

        /// <summary>
        /// 更新音色分类后操作
        /// </summary>
        protected override void AfterUpdateSoundTypes()
        {
            base.AfterUpdateSoundTypes();
            // Cached voice lists belong to the old sound types, so they are dropped. Setting the
            // index to 0 needs at least one sound type; it loads the first type, which also
            // refills AllVoices.
            cacheVoicesDic.Clear();
            AllVoices?.Clear();
            SelectedSoundTypeIndex = 0;
        }

        protected override void InputTextChanged()
        {
            // The smart-match button shows only for non-empty input that isManualInput marks as
            // typed by hand.
            this.IntelligentMatchingVisibility = string.IsNullOrEmpty(InputText) || isManualInput == false ? Visibility.Collapsed : Visibility.Visible;

            //切换到了智能匹配模式，弹出引导提示
            if (IntelligentMatchingVisibility == Visibility.Visible && AppSettings.ShowMultiplayerTimbreGuide)
            {
                // A one-step guide points at the smart-match button in the main window. It is
                // shown once, after which the setting is cleared.
                var items = new List<GuideModel>()
                {
                    new GuideModel()
                    {
                        Step = 1,

                        TipText = LangEx.Get("MultiplayerTimbreGuidedTips"),

                        Title = "",

                        UserControl = GuideControlHelper.FindControl<ImageButton>("intelligentMatchingToneBtn", System.Windows.Application.Current.MainWindow),

                        ArrowDirection = StepTip.Direction.Left,

                        ButtonContent = LangEx.Get("GuideKnown"),

                        TotalStep = 1,
                    },
                };

                GuideDialog.ShowDialog(items, () => { });

                AppSettings.ShowMultiplayerTimbreGuide = false;
            }
            base.InputTextChanged();
        }

        /// <summary>
        /// 计算这一次合成需要扣除的点数
        /// </summary>
        /// <returns>扣除的点数</returns>
        public override int CalculateDeductionPoints()
        {
            // The tone page is billed against equity2 and counts the characters of the synthesis
            // contents. The input page is billed against equity and counts InputText. Either count
            // is divided by price and rounded up: 250 characters at price 100 give 3.
            var currentEquity = MultiplayerTonePage == Visibility.Visible ? equity2 : equity;

            if (MultiplayerTonePage == Visibility.Collapsed)//当前页面被合成的文本
            {
                return (int)Math.Ceiling((double)this.InputText.Length / (double)currentEquity.equity.price);
            }
            else
            {
                var totalWordCount = GetTotalWordCount(CurrentItem.Synthesis);
                return (int)Math.Ceiling((double)totalWordCount / (double)currentEquity.equity.price);
            }
        }

        /// <summary>
        /// 构建SpeechResult
        /// </summary>
        /// <param name="truncation"></param>
        /// <param name="token"></param>
        /// <param name="isSingleUser"></param>
        /// <returns></returns>
        protected override async Task<SpeechResult<SpeechDataBase>> GetSpeechResult(int truncation, CancellationToken token, bool isSingleUser = false)
        {
            CalculateDeductionPoints();
            // Times the synthesis request; the elapsed seconds go into the success event as
            // completeDuration.
            var datetime = DateTime.Now;
            var result = await AITextToAudioProcess.SynthesisTask(new SynthesisTask(CurrentItem.Synthesis) { truncation_at = truncation }, token);
            var duration = (DateTime.Now - datetime).TotalSeconds;
            SpeechResult<SpeechDataBase> data = new SpeechResult<SpeechDataBase>
            {
                status = result.status,
                data = result.data,
                message = result.message,

            };
            // A 200 status sends a success event that includes one trans_voice entry per character
            // (trans_voice1, trans_voice2, ...). Any other status sends a failure event with the
            // server message.
            if (data.status == 200)
            {
                var dicdata = new Dictionary<string, string>()
                     {
                        { "event_name","edit_result"},
                        { "result","success"},
                        { "mode","mulit"},
                        { "func_name","text-to-speech"},
                        { "text_count",CurrentItem.Contents.Sum(c => c.Content.Length).ToString()},
                        { "format",CurrentItem.Synthesis.format},
                        { "time",data.data.duration.ToString()},
                        { "trans_lang",CurrentItem.Language},
                        {"completeDuration",duration.ToString() },
                        {"role_count",CurrentItem.Characters.Count.ToString() }
                     };
                int i = 0;
                foreach (var item in CurrentItem.Characters)
                {
                    dicdata.Add($"trans_voice{++i}", item.Voice);
                }
                BehaviorStatistics.RealTimeSetDataNew(dicdata);
            }
            else
            {
                var dicdata = new Dictionary<string, string>()
                     {
                        { "event_name","edit_result"},
                        { "result","fail"},
                        { "mode","mulit"},
                        { "func_name","text-to-speech"},
                        { "reason",data.message}
                     };
                BehaviorStatistics.RealTimeSetDataNew(dicdata);
            }
            // Returns a fresh result with the same status, data and message.
            return new SpeechResult<SpeechDataBase>
            {
                status = result.status,
                data = result.data,
                message = result.message,
            };
        }

        /// <summary>
        /// 额度文本限制检查
        /// </summary>
        /// <param name="textToProcess"></param>
        /// <returns></returns>
        protected override bool CheckTrialLimit(out string textToProcess)
        {
            // Returns true with an empty text when the total is within the trial word limit or
            // when no quota remains.
            textToProcess = string.Empty;

            var limitCompare = GetTotalWordCount(CurrentItem.Synthesis);
            // The dialog appears only when the total exceeds limit_word_count while quota remains
            // (limit - used > 0).
            if (limitCompare > equity2.equity.limit_word_count && equity2.equity.limit - equity2.equity.used > 0)
            {
                var closeType = 0;
                MessageDialogHelper.ShowCancel(LangEx.Get("Tips"),
                     string.Format(LangEx.Get("TrialText"), equity2.equity.limit_word_count) + "\n"
                     + string.Format(LangEx.Get("EstimatedDeduction"), this.Granulating),
                    LangEx.Get("Buy"),
                     string.Format(LangEx.Get("TrialBtn"), equity2.equity.limit_word_count),
                     delegate
                     {
                         closeType = 1;
                         return VipInfo.DoPurchase("AI");
                     },
                     delegate
                     {
                         closeType = 2;
                         return true;
                     }
                 );

                // closeType records which dialog button ran. With 1 (buy), the purchase starts,
                // account info refreshes in the background, and the method returns false. With 2
                // (trial), the word limit is returned as text for the caller. With 0, the dialog
                // closed another way, and the method returns false.
                if (closeType == 1)
                {
                    _ = VipInfo.RefreshActiveInfo();

                    return false;
                }
                else if (closeType == 2)
                {
                    textToProcess = equity2.equity.limit_word_count.ToString();
                    return true;
                }
                else
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// 获取复合内容中文字数量
        /// </summary>
        /// <param name="synthesis"></param>
        /// <returns></returns>
        public int GetTotalWordCount(Synthesis synthesis)
        {
            // Counts characters, not words. Null contents give 0, and items with null text are
            // skipped; for example, "ab", null and "cde" give 5.
            var totalWordCount = synthesis.contents?
               .Where(item => item.Content != null)
               .Sum(item => item.Content.Length) ?? 0;

            return totalWordCount;
        }

        /// <summary>
        /// 更新音色列表（带缓存机制）
        /// </summary>
        /// <param name="soundType">音色类型（如男声/女声）</param>
        /// <param name="applang">应用语种（如中文普通话）</param>
        /// <param name="cancellationToken">取消令牌（支持取消网络请求）</param>
        protected override async Task UpdateVoiceItems(string soundType, string applang, CancellationToken cancellationToken = default)
        {
            try
            {
                // The base call fills VoicesItems for the type; an empty result is replaced by the
                // first cached list.
                await base.UpdateVoiceItems(soundType, applang, cancellationToken);

                if (VoicesItems.Count == 0)
                {
                    VoicesItems = cacheVoicesDic.FirstOrDefault().Value;
                }

                // The cache entry for the type is removed before the new one is added, because
                // Dictionary.Add throws on an existing key.
                if (cacheVoicesDic.ContainsKey(soundType))
                {
                    cacheVoicesDic.Remove(soundType);
                }

                cacheVoicesDic.Add(soundType, VoicesItems);

                // The first sound type's list also becomes AllVoices, which the character audition
                // lookup searches.
                if (soundType.Equals(SoundTypeItems.FirstOrDefault()))
                {
                    AllVoices = VoicesItems;
                }

                // While the character popup is open, the character's voice is selected in the new
                // list and the type is stored on the character. Reopening the popup then starts on
                // this type.
                if (DisplayCharacterItem != null)
                {
                    MatchVoice(VoicesItems);

                    DisplayCharacterItem.type = soundType;
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and not rethrown, so the fire-and-forget callers see no
                // exception.
                log.Error(ex);
            }
        }

        /// <summary>
        /// 重置数据
        /// </summary>
        public override void ResetData()
        {
            base.ResetData();

            // Cancels the token of any running smart match and releases it.
            if (matchCancelTokenSource != null)
            {
                matchCancelTokenSource.Cancel();
                matchCancelTokenSource.Dispose();
                matchCancelTokenSource = null;
            }

            MultiplayerTonePage = Visibility.Collapsed;
            TranslationRecordPageVisibility = Visibility.Collapsed;
            // Contents and characters are cleared before CurrentItem is set to null; the setter
            // then detaches the collection handler.
            CurrentItem?.Contents.Clear();
            CurrentItem?.Characters.Clear();
            HistoryItems.Clear();
            historyCurrentPage = 1;
            hasMore = true;
            // Setting the filter to empty runs ExecuteSearchCommand, which clears the history list
            // again and starts loading its first page.
            RecordFilterText = "";

            Stop();

            CurrentItem = null;

            // A local-type BackgroundMusic with an empty URL and id 1 goes through
            // OnBackgroundMusicSelected. Its save returns at once because CurrentItem is null and
            // the tone page is hidden. The second built-in list entry is then selected, so
            // BackgroundMusicItems needs at least two entries.
            SelectedBackgroundMusicItem = new BackgroundMusic() { MusicType = BackgroundMusic.BackgroundMusicType.Local, url = "", id = 1 };
            OnBackgroundMusicSelected(SelectedBackgroundMusicItem);

            SelectedBackgroundMusicItem = BackgroundMusicItems[1];
        }

        /// <summary>
        /// 切换左右方法
        /// </summary>
        public override void SwitchCancel()
        {
            // Clears the project, the input and the free tip, then lets the base class finish
            // switching.
            ResetData();
            InputText = "";
            RefreshFreeTip();
            base.SwitchCancel();
        }

        /// <summary>
        /// 智能匹配音色
        /// </summary>
        /// <returns></returns>
        private async Task IntelligentMatchAsync()
        {
            // Points are computed before any check and kept in Granulating for the trial dialog
            // text and the comparison below.
            this.Granulating = this.CalculateDeductionPoints();
            var dic = new Dictionary<string, string>()
                {
                    {"mode","multi" },
                    {"event_name","button_click" },
                    {"button_name","click_smart_matching"},
                    {"page_name",Id }
                };
            BehaviorStatistics.RealTimeSetDataNew(dic);

            // Text shorter than 50 characters is rejected with a prompt.
            if (InputText.Length < 50)
            {
                this.WarningPrompt(LangEx.Get("ContentTooShortTip"));
                return;
            }

            if (!VipInfo.IsLogin)
            {
                // The account window may log the user in, so IsLogin is checked again afterwards.
                Passport.Instance.ShowAccountWindow(false);
            }

            if (VipInfo.IsLogin)
            {
                var existingText = this.InputText;

                // The number returned by Convertlimit is compared with Granulating. A value of 0
                // stops the match. A value not above Granulating goes through the base trial-limit
                // check, which may stop it or leave a shortened text in TrialCutText; when it
                // does, that text is matched instead of the full input.
                var intValue = await Convertlimit(() => IsConvertSkip);

                if (intValue == 0)
                {
                    IsIntelligentPogressVisibility = Visibility.Collapsed;
                    return;
                }
                else if (intValue <= Granulating)
                {
                    if (!base.CheckTrialLimit(out existingText))
                    {
                        return;
                    }

                    if (!string.IsNullOrEmpty(TrialCutText))
                    {
                        existingText = TrialCutText;
                    }
                }

                ConversionPogress = 0;
                IsIntelligentPogressVisibility = Visibility.Visible;

                if (!string.IsNullOrWhiteSpace(InputText))
                {
                    try
                    {
                        // Cancels and disposes any previous match before creating a new token
                        // source, so a repeat click and ResetData both act on the newest match
                        // only.
                        if (matchCancelTokenSource != null)
                        {
                            matchCancelTokenSource.Cancel();
                            matchCancelTokenSource.Dispose();
                            matchCancelTokenSource = null;
                        }

                        matchCancelTokenSource = new CancellationTokenSource();

                        //注册智能匹配进度
                        AITextToAudioProcess.ProgressCallBack += AITextToAudioProcess_ProgressCallBack;

                        // The progress handler is attached only around this request. The trimmed
                        // text is matched in the app's language code.
                        var resultData = await AITextToAudioProcess.MultipleProcessMatchSpeechTask(Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language), existingText.Trim(), matchCancelTokenSource.Token);

                        //取消进度注册
                        AITextToAudioProcess.ProgressCallBack -= AITextToAudioProcess_ProgressCallBack;

                        // Null data or a state other than 1 hides the progress bar and passes the
                        // result to HandleIllegalContentAsync.
                        if (resultData.data == null || resultData.data.state != 1)
                        {
                            IsIntelligentPogressVisibility = Visibility.Collapsed;
                            await HandleIllegalContentAsync(new SpeechResult<SpeechDataBase>
                            {
                                status = resultData.status,
                                data = resultData.data,
                                message = resultData.message
                            });
                        }

                        // Only status 200 with state 1 replaces CurrentItem, opens the tone page
                        // and saves the new item at once.
                        if (resultData.status == 200 && resultData.data.state == 1)
                        {
                            this.CurrentItem = new MultiTextToVoiceItem(resultData.data);
                            MultiplayerTonePage = Visibility.Visible;

                            SaveHistoryCommand.Execute(null);

                            var dicdata = new Dictionary<string, string>()
                                {
                                    { "event_name","button_click"},
                                    { "button_name","smart_matching_success"},
                                    { "page_name",Id},
                                    { "mode","mulit"},
                                    { "role_count",CurrentItem.Characters.Count.ToString()},
                                    { "text_count",CurrentItem.Contents.Sum(c => c.Content.Length).ToString()},
                                    { "text", string.Join("\n", CurrentItem.Contents.Select(c => c.Content))}
                                };
                            BehaviorStatistics.RealTimeSetDataNew(dicdata);
                        }
                    }
                    catch (TaskCanceledException ex)
                    {
                        Console.WriteLine("取消");
                    }
                    catch (WebServerException webEx)
                    {
                        BehaviorStatistics.RealTimeSetDataNew(webEx.Data);
                        log.Error("save history error", webEx);
                    }
                    catch (Exception ex)
                    {
                        log.Error("intelligent match error", ex);
                    }
                }

                // Every path that reaches here after login hides the progress bar and refreshes
                // the free tip.
                IsIntelligentPogressVisibility = Visibility.Collapsed;
                RefreshFreeTip();
            }
        }
    }
}
