/*
 * Runs speech-to-text conversion for one imported media file and manages the searchable history of
 * past conversions. An import goes ImportFile → AudioTextConvertlimit (points and free-trial
 * quota) → AudioHelper.OutputAudio → AIVoiceToTextAsync (upload, start task) →
 * ExtractTextSummaryAsync. That last step fills CurrentAIVoiceToTextDetail, which is then put at
 * the head of HistoryItems. State shared across these steps includes the inherited isCancel flag
 * (set when the progress dialog closes), the fileLoad loading dialog (closed on most exit paths),
 * and searchVersion (lets LoadHistoryData drop stale pages). BackToImport resets all view state,
 * and commands handle history selection, rename, delete, export, retry and translation.
 */
using System;
using GalaSoft.MvvmLight.Command;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Collections.ObjectModel;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using log4net;
using Zenvitor.Media.Editing;
using RecCloud.CustomControl.Dialogs;
using RecCloud.WebServer;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Model;
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro.Models.AIVoiceToTextModel;
using Zenvitor.Media.Editing.Model;
using Zenvitor.LightEditorPro.Helpers;
using System.Threading;
using System.Threading.Tasks;
using Xceed.Wpf.Toolkit;

namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>
    /// Inherited members such as Id, HasSource, FilePath, Title, fileLoad, uniqid, isCancel,
    /// StatueCode, Size, Duration and Extention come from VideoOperateViewModel and are used
    /// throughout the import and upload flow.
    /// </summary>
    class AIVoiceToTextViewModel : VideoOperateViewModel
    {
        /// <summary>
        /// Progress window created in AIVoiceToTextAsync and bound to AudioToTextPogress; its
        /// Closed handler sets isCancel, and the catch block in ImportFile closes it when
        /// conversion throws.
        /// </summary>
        private ProgressDialog dialog;
        /// <summary>
        /// Static, so every instance shares it; each limit method recomputes it from the account
        /// points before comparing it with a file duration in seconds.
        /// </summary>
        private static long audioToTextConvertlimitTimes;
        /// <summary>
        /// Seconds the current import may convert, as returned by AudioTextConvertlimit; ImportFile
        /// stops when this is zero or less.
        /// </summary>
        private double allowedSeconds;

        /// <summary>
        /// History service keyed by this page's Id; it serves the paged list, title updates and
        /// record deletion.
        /// </summary>
        private AllHistoryRequestProcess allHistory;

        /// <summary>
        /// Token for the translation in progress; Translate cancels and disposes the previous
        /// source before creating a new one, and BackToImport does the same, so at most one token
        /// is live here.
        /// </summary>
        private CancellationTokenSource translateTokenSource;

        private int columns;

        /// <summary>
        /// FreeConvertTip2 starts from the value 10 until RreshFreeCovertTip replaces it with the
        /// quota fetched from the server, converted to minutes.
        /// </summary>
        public AIVoiceToTextViewModel()
        {
            allHistory = new AllHistoryRequestProcess(Id);
            TranslateVM = new AutoToTextTranslate(this);
            FreeConvertTip2 = string.Format(LangEx.Get("AudioeEuity1"), 10);
            // The handler keeps the free-quota tip in step with login state and returns the page
            // to import on logout.
            Passport.Instance.OnPassportLoginedStatusChanged += Instance_OnPassportLoginedStatusChanged;
        }

        /// <summary>
        /// On logout the page drops any loaded source and resets to import; on login only the quota
        /// tip is refreshed.
        /// </summary>
        private void Instance_OnPassportLoginedStatusChanged(Passport sender, EventArgs e)
        {
            if (!sender.IsLogin)
            {
                HasSource = false;
                BackToImport();
                // RreshFreeCovertTip itself checks Passport.Instance.IsLogin when it applies the
                // result, so the tip is hidden after logout whatever argument is passed.
                RreshFreeCovertTip(false);
            }
            else
            {
                RreshFreeCovertTip(true);
            }
        }

        /// <summary>
        /// Breakpoints: a width of 1380 or less gives 3 columns, 1381 to 1599 gives 4, and 1600 or
        /// more gives 5; for example 1500 → 4.
        /// </summary>
        public void UpdateColumnsBasedOnWindowWidth(double width)
        {
            if (width <= 1380)
            {
                Columns = 3;
            }
            else if (width < 1600)
            {
                Columns = 4;
            }
            else
            {
                Columns = 5;
            }
        }

        public int Columns
        {
            get
            {
                return columns;
            }
            set
            {
                this.Set(() => this.Columns, ref this.columns, value);
            }
        }

        private string freeConvertTip;

        public string FreeConvertTip
        {
            get
            {
                return freeConvertTip;
            }
            set
            {
                this.Set(() => this.FreeConvertTip, ref this.freeConvertTip, value);
            }
        }

        private string freeConvertTip2;

        public string FreeConvertTip2
        {
            get { return freeConvertTip2; }
            set { this.Set(() => FreeConvertTip2, ref this.freeConvertTip2, value); }
        }

        private bool isTranslationPopup;

        public bool IsTranslationPopup
        {
            get
            {
                return isTranslationPopup;
            }
            set
            {
                this.Set(() => this.IsTranslationPopup, ref this.isTranslationPopup, value);
            }
        }

        #region override

        /// <summary>
        /// Forces AllHistoryCommand through its login and account-refresh path.
        /// </summary>
        public override bool CheckLogin => true;

        public override bool DoCheckHash => false;

        /// <summary>
        /// True only while a source is loaded and the history page is hidden, that is, while a
        /// conversion result is on screen.
        /// </summary>
        public override bool NeedCancel => HistoryPageVisbility == Visibility.Collapsed && HasSource;

        #endregion override

        /// <summary>
        /// Its InitInfos is called each time a non-null detail is assigned to
        /// CurrentAIVoiceToTextDetail.
        /// </summary>
        public AutoToTextTranslate TranslateVM { get; set; }

        private int audioToTextPogress;

        /// <summary>
        /// Bound to the progress dialog's ProgressProperty; ImportFile sets it to 0 before each
        /// attempt and Aiprocess_ProgressCallBack updates it.
        /// </summary>
        public int AudioToTextPogress
        {
            get { return audioToTextPogress; }
            set { this.Set(() => this.AudioToTextPogress, ref this.audioToTextPogress, value); }
        }

        private int itemProgress;

        /// <summary>
        /// One value shared by every retry in progress, so two retries running at once both write
        /// to it.
        /// </summary>
        public int ItemProgress
        {
            get { return itemProgress; }
            set { this.Set(() => this.ItemProgress, ref this.itemProgress, value); }
        }

        //历史记录相关
        //当前文件时长，单位：秒
        private double fileDuration = 0;

        //提交转文稿转换任务时已被截断的时长，单位：秒
        public double ConvertCutDuration { get; set; } = 0;

        /// <summary>
        /// While true, NewProjectCommand ignores clicks; BackToImport clears it.
        /// </summary>
        public bool isLoading = false;

        /// <summary>
        /// Next page number to request; ExecuteSearchCommand resets it to 1 and LoadHistoryData
        /// increments it after each page it accepts.
        /// </summary>
        private int historyCurrentPage = 1;

        /// <summary>
        /// Incremented on every new search; LoadHistoryData captures it before awaiting and
        /// discards its result if it changed, so a slow old query cannot add items to a newer list.
        /// </summary>
        private int searchVersion = 0;

        /// <summary>
        /// Becomes false once page × per_page reaches the server's count, which stops
        /// LoadHistoryData from requesting further pages.
        /// </summary>
        private bool hasMore = true;

        /// <summary>
        /// Set by the purchase dialog callbacks in AudioTextConvertlimit: 1 for buy, 2 for trial
        /// and 0 otherwise. It is read right after ShowCancel returns, so the callbacks must have
        /// run by then.
        /// </summary>
        private int closeType = 0;

        private bool showFreeConvertTip = false;

        public bool ShowFreeConvertTip
        {
            get
            {
                return showFreeConvertTip;
            }
            set
            {
                Set(() => ShowFreeConvertTip, ref showFreeConvertTip, value);
            }
        }

        private bool showFreeTime = false;

        public bool ShowFreeTime
        {
            get
            {
                return showFreeTime;
            }
            set
            {
                Set(() => ShowFreeTime, ref showFreeTime, value);
            }
        }

        /// <summary>
        /// Imported track used both for audio extraction and for preview through SetPreview.
        /// </summary>
        private TrackItem sourceItem;
        public TrackItem SourceItem
        {
            get => sourceItem;
            set { Set(() => SourceItem, ref sourceItem, value); }
        }

        /// <summary>
        /// The three checkbox flags are passed in this order (one, two, three) to every ExportAsync
        /// call here.
        /// </summary>
        private bool isCheckBoxOne = true;

        public bool IsCheckBoxOne
        {
            get
            {
                return isCheckBoxOne;
            }
            set
            {
                Set(() => IsCheckBoxOne, ref isCheckBoxOne, value);
            }
        }

        private bool isCheckBoxTwo = false;

        public bool IsCheckBoxTwo
        {
            get
            {
                return isCheckBoxTwo;
            }
            set
            {
                Set(() => IsCheckBoxTwo, ref isCheckBoxTwo, value);
            }
        }

        private bool isCheckBoxThree = false;

        public bool IsCheckBoxThree
        {
            get
            {
                return isCheckBoxThree;
            }
            set
            {
                Set(() => IsCheckBoxThree, ref isCheckBoxThree, value);
            }
        }

        /// <summary>
        /// Task id of the conversion last started or opened; AIVoiceToTextAsync and
        /// ItemClickCommand set it.
        /// </summary>
        private string fileTskId;

        public string FileTskId
        {
            get { return fileTskId; }
            set
            {
                Set(() => FileTskId, ref fileTskId, value);
            }
        }

        /// <summary>
        /// Besides showing or hiding the history list, it affects NeedCancel and whether a
        /// deleted-record error reopens the history.
        /// </summary>
        private Visibility historyPageVisbility = Visibility.Collapsed;

        public Visibility HistoryPageVisbility
        {
            get { return historyPageVisbility; }
            set { Set(() => HistoryPageVisbility, ref historyPageVisbility, value); }
        }

        /// <summary>
        /// Starts as an empty detail, not null, so ISStreamBack checks in BackCommand and
        /// AllHistoryCommand can read it before any conversion.
        /// </summary>
        private AIVoiceToTextDetail currentAIVoiceToTextDetail = new AIVoiceToTextDetail(null);

        public AIVoiceToTextDetail CurrentAIVoiceToTextDetail
        {
            get => currentAIVoiceToTextDetail;
            set
            {
                // Unsubscribing first keeps a detail that is no longer shown from writing into
                // hotIssueVisibilityStates.
                if (currentAIVoiceToTextDetail != null)
                {
                    currentAIVoiceToTextDetail.IsHotIssueVisibleChanged -= CurrentAIVoiceToTextDetail_IsHotIssueVisibleChanged;
                }

                Set(() => CurrentAIVoiceToTextDetail, ref currentAIVoiceToTextDetail, value);

                if (value != null)
                {
                    value.IsHotIssueVisibleChanged += CurrentAIVoiceToTextDetail_IsHotIssueVisibleChanged;

                    // Translation info is reinitialised for every non-null detail, including the
                    // empty ones created on reset.
                    TranslateVM.InitInfos();
                }
            }
        }

        /// <summary>
        /// Stores the new visibility under the current task id, so reopening the same record from
        /// history restores it.
        /// </summary>
        private void CurrentAIVoiceToTextDetail_IsHotIssueVisibleChanged(bool newValue)
        {
            if (CurrentAIVoiceToTextDetail != null) {
                hotIssueVisibilityStates[CurrentAIVoiceToTextDetail.AudioToTextItem.task_id] = newValue;
            }
        }

        /// <summary>
        /// Records shown on the history page; LoadHistoryData appends pages, AIVoiceToTextAsync
        /// inserts new results at index 0, and the delete command removes entries.
        /// </summary>
        private ObservableCollection<AIVoiceToTextDetail> historyItems = new ObservableCollection<AIVoiceToTextDetail>();

        public ObservableCollection<AIVoiceToTextDetail> HistoryItems
        {
            get => historyItems;
            set { Set(() => HistoryItems, ref historyItems, value); }
        }

        /// <summary>
        /// LoadHistoryData sets this to true before each page request.
        /// </summary>
        public bool shouldResetScrollPosition = false;
        private bool isItemChoosingPopup;

        public bool IsItemChoosingPopup
        {
            get
            {
                return isItemChoosingPopup;
            }
            set
            {
                Set(() => IsItemChoosingPopup, ref isItemChoosingPopup, value);
            }
        }

        /// <summary>
        /// ExportHistoryItemCommand sets this while exporting; the next ItemClickCommand call then
        /// only clears it and returns, so an export click also raising the item click does not open
        /// the record.
        /// </summary>
        private bool isButtonClicked = false;

        public bool IsButtonClicked
        {
            get
            {
                return isButtonClicked;
            }
            set
            {
                Set(() => IsButtonClicked, ref isButtonClicked, value);
            }
        }

        //查询历史记录相关
        /// <summary>
        /// 搜索输入文本
        /// </summary>
        private string recordFilterText;

        /// <summary>
        /// Clearing the text (null, empty or whitespace) reruns the search at once, while non-empty
        /// text waits for SearchCommand. BackToImport sets "" and so also starts a history load
        /// through ExecuteSearchCommand.
        /// </summary>
        public string RecordFilterText
        {
            get
            {
                return recordFilterText;
            }
            set
            {
                Set(() => RecordFilterText, ref recordFilterText, value);
                if (string.IsNullOrWhiteSpace(value))
                {
                    ExecuteSearchCommand();
                }
            }
        }

        private bool isLoadingData;

        public bool IsLoadingData
        {
            get
            {
                return isLoadingData;
            }
            set
            {
                Set(() => IsLoadingData, ref isLoadingData, value);
            }
        }

        private bool hasRecordSelected = false;

        public bool HasRecordSelected
        {
            get
            {
                return hasRecordSelected;
            }
            set
            {
                // Guarantees a non-null current detail before the selection flag changes.
                if (CurrentAIVoiceToTextDetail == null)
                    CurrentAIVoiceToTextDetail = new AIVoiceToTextDetail(null);
                Set(() => HasRecordSelected, ref hasRecordSelected, value);
            }
        }

        private int recordSelectedCount = 0;

        public int RecordSelectedCount
        {
            get
            {
                return recordSelectedCount;
            }
            set
            {
                // Setting the count also derives HasRecordSelected, so bindings need only update
                // this value.
                Set(() => RecordSelectedCount, ref recordSelectedCount, value);
                HasRecordSelected = value > 0;
            }
        }

        private RelayCommand<object> popupRecordDeleteCommand = null;

        public RelayCommand<object> PopupRecordDeleteCommand
        {
            get
            {
                // Argument 0 or null deletes every selected record through DeleteRecordCommand
                // with a null argument (bulk mode). Argument 1 clears the selection and recounts,
                // which drops RecordSelectedCount to 0.
                return popupRecordDeleteCommand ?? new RelayCommand<object>((args) =>
                {
                    int type = Convert.ToInt32(args ?? 0);
                    switch (type)
                    {
                        case 0:
                            var list = HistoryItems.Where(o => o.IsSelected).ToList();
                            if (list.Count > 0)
                                DeleteRecordCommand?.Execute(null);
                            break;

                        case 1:
                            var itemList = HistoryItems.Where(i => i.IsSelected).ToList();
                            itemList.ForEach(i => i.IsSelected = false);
                            RecordSelectedCount = HistoryItems.Count(i => i.IsSelected);
                            break;
                    }
                });
            }
        }

        private void UpdateSelectionCount()
        {
            // Recounts selected items from the list itself rather than tracking increments; a null
            // list counts as 0.
            RecordSelectedCount = HistoryItems?.Count(i => i.IsSelected) ?? 0;
            HasRecordSelected = RecordSelectedCount > 0;
        }

        private RelayCommand<AIVoiceToTextDetail> recordCheckCommand = null;

        public RelayCommand<AIVoiceToTextDetail> RecordCheckCommand
        {
            get
            {
                // Toggles the clicked record and recounts so the bulk-action bar follows the
                // selection.
                return recordCheckCommand ?? new RelayCommand<AIVoiceToTextDetail>((item) =>
                {
                    if (item != null)
                    {
                        item.IsSelected = !item.IsSelected;
                        UpdateSelectionCount();
                    }
                });
            }
        }

        private RelayCommand searchCommand = null;

        public RelayCommand SearchCommand
        {
            get
            {
                // Created once and cached in searchCommand.
                return searchCommand ?? (searchCommand = new RelayCommand(() =>
                {
                    ExecuteSearchCommand();
                }));
            }
        }

        private RelayCommand backCommand = null;

        public RelayCommand BackCommand
        {
            get
            {
                return backCommand ?? (backCommand = new RelayCommand(() =>
                {
                    // While the detail reports ISStreamBack, leaving is refused and the
                    // RetryWarning text is shown through the detail instead.
                    if (CurrentAIVoiceToTextDetail.ISStreamBack)
                    {
                        CurrentAIVoiceToTextDetail.MaxSelectionLimitedCommandImp(Lang.Get("RetryWarning"));
                        return;
                    }
                    BackToImport();
                }));
            }
        }

        /// <summary>
        /// Per-task hot-issue visibility kept in memory for this view model's lifetime;
        /// BackToImport does not clear it.
        /// </summary>
        private Dictionary<string, bool> hotIssueVisibilityStates = new Dictionary<string, bool>();

        private RelayCommand<AIVoiceToTextDetail> itemClickCommand = null;

        public RelayCommand<AIVoiceToTextDetail> ItemClickCommand
        {
            get
            {
                return itemClickCommand ?? new RelayCommand<AIVoiceToTextDetail>(async (itemDetail) =>
                {
                    var dic = new Dictionary<string, string> { { "event_name", "button_click"}, { "button_name", "view"} };
                    BehaviorStatistics.RealTimeSetDataNew(dic);

                    // Swallows the click that accompanies an export button press; see
                    // IsButtonClicked.
                    if (IsButtonClicked)
                    {
                        IsButtonClicked = false;
                        return;
                    }

                    if (itemDetail != null)
                    {
                        // Must be assigned before ExtractTextSummaryAsync, which reads the task id
                        // and writes results through currentAIVoiceToTextDetail.
                        CurrentAIVoiceToTextDetail = itemDetail;

                        fileLoad = new FileLoadDialog();
                        fileLoad.ShowLoadingDialog(LangEx.Get("Exporting"), false);
                        // Cut duration 0 here, since opening a finished record involves no trial
                        // truncation.
                        AIAudioToTextProcess aiprocess = new AIAudioToTextProcess(Id, CurrentAIVoiceToTextDetail.AudioToTextItem.title,
                            Passport.Instance.ApiToken, "", 0, Lang.GetLangCode(AppSettings.Language));
                        CurrentAIVoiceToTextDetail.SelectedTabIndex = 0;

                        bool lastVisibility;
                        // Restores the visibility saved for this task id, or shows hot issues when
                        // the record is opened for the first time.
                        if (hotIssueVisibilityStates.TryGetValue(CurrentAIVoiceToTextDetail.AudioToTextItem.task_id, out lastVisibility))
                        {
                            CurrentAIVoiceToTextDetail.IsHotIssueVisible = lastVisibility;
                        }
                        else
                        {
                            CurrentAIVoiceToTextDetail.IsHotIssueVisible = true;
                        }

                        // ExtractTextSummaryAsync shows its own failure and retry dialogs, so only
                        // the final success flag matters here.
                        var success = await ExtractTextSummaryAsync(aiprocess: aiprocess, CurrentAIVoiceToTextDetail.AudioToTextItem.task_id, CurrentAIVoiceToTextDetail.AudioToTextItem.duration, download: true);

                        // Also runs after failure; ExtractTextSummaryAsync may already have closed
                        // this dialog on its error paths.
                        fileLoad.Close();

                        // On failure the history page stays visible; on success the detail view
                        // replaces it.
                        if (success)
                        {
                            CurrentAIVoiceToTextDetail.LoadMoreChatMessages();
                            HistoryPageVisbility = Visibility.Collapsed;
                            FileTskId = CurrentAIVoiceToTextDetail.AudioToTextItem.task_id;
                            // Saves the detail's previousIsHotIssueVisibleState for this task so
                            // the next open restores it.
                            hotIssueVisibilityStates[CurrentAIVoiceToTextDetail.AudioToTextItem.task_id] = CurrentAIVoiceToTextDetail.previousIsHotIssueVisibleState;
                        }
                    }
                });
            }
        }

        private RelayCommand<AIVoiceToTextDetail> itemUpdateCommand = null;

        public RelayCommand<AIVoiceToTextDetail> ItemUpdateCommand
        {
            get
            {
                // Renames a record: a non-empty title is sent to the server and remembered as
                // lastTitle; an empty title is reverted to lastTitle without any request.
                return itemUpdateCommand ?? new RelayCommand<AIVoiceToTextDetail>(async (args) =>
                {
                    //修改历史记录标题
                    if (args != null)
                    {
                        if (!string.IsNullOrEmpty(args.AudioToTextItem.title))
                        {
                            var result = await allHistory.GetUpdateData(args.AudioToTextItem.task_id, args.AudioToTextItem.title, Passport.Instance.ApiToken);
                            // lastTitle is updated whatever the server result is.
                            args.AudioToTextItem.lastTitle = args.AudioToTextItem.title;
                        }
                        else
                        {
                            args.AudioToTextItem.title = args.AudioToTextItem.lastTitle;
                        }
                    }
                });
            }
        }

        private RelayCommand<object> deleteRecordCommand = null;

        public RelayCommand<object> DeleteRecordCommand
        {
            get
            {
                // A non-null argument deletes that single record; null deletes every selected
                // record. Records are removed from HistoryItems only after the server reports
                // success.
                return deleteRecordCommand ?? new RelayCommand<object>(async (obj) =>
                {
                    //如果为空说明为是底部按钮区域时触发的
                    List<string> idsToDelete;
                    if (obj != null)
                    {
                        var individualRecord = obj as AIVoiceToTextDetail;
                        idsToDelete = new List<string> { individualRecord.AudioToTextItem.task_id };
                    }
                    else
                    {
                        idsToDelete = HistoryItems.Where(o => o.IsSelected)
                            .Select(o => o.AudioToTextItem.task_id).ToList();
                    }

                    string message = LangEx.Get("DeleteRecordTip") + "\n" +
                            LangEx.Get("DeleteRecordTip2") + "\n";
                    // Item1 tells whether the user confirmed; Item2 is the checkbox state, which
                    // starts from the value saved in AppSettings.
                    var result = MessageDialogHelper.ShowCancelWithCheck
                        (
                            LangEx.Get("Tips"),
                            message,
                            LangEx.Get("OnlyDelCurrent"),
                            null,
                            null,
                            550, AppSettings.IsSpeechToTextDelChecked, ""
                        );

                    if (!result.Item1) return;
                    // The checkbox selects the server delete mode: ticked sends type 2, unticked
                    // sends type 1.
                    int type = result.Item2 ? 2 : 1;

                    var isItemSuccess = false;
                    try
                    {
                        isItemSuccess = await allHistory.DeleteSpeechToTextRecords(
                            idsToDelete, type, Passport.Instance.ApiToken);

                        if (isItemSuccess)
                        {
                            // For each deleted id the local item is removed, the selection is
                            // recounted and one delete statistics event is sent, so deleting 3
                            // records sends 3 events.
                            idsToDelete.ForEach(taskId =>
                            {
                                var itemToRemove = HistoryItems.FirstOrDefault(p => p.AudioToTextItem.task_id == taskId);
                                if (itemToRemove != null)
                                {
                                    HistoryItems.Remove(itemToRemove);
                                }

                                RecordSelectedCount = HistoryItems.Count(o => o.IsSelected);
                                var dic = new Dictionary<string, string> { { "event_name", "button_click" }, { "button_name", "delete" }, { "page_name", Id } };
                                BehaviorStatistics.RealTimeSetDataNew(dic);
                            });
                        }
                    }
                    catch (WebServerException e)
                    {
                        BehaviorStatistics.RealTimeSetDataNew(e.Data);
                        log.Error("delete record error", e);
                    }

                    // The checkbox choice is remembered for the next delete dialog even when the
                    // request failed with a logged WebServerException.
                    AppSettings.IsSpeechToTextDelChecked = result.Item2;
                });
            }
        }

        private RelayCommand<string> allHistoryCommand = null;

        public RelayCommand<string> AllHistoryCommand
        {
            get
            {
                // Opens the history page: the user must be logged in, account info is refreshed,
                // and the page is refused while the current detail is streaming.
                return allHistoryCommand ?? (allHistoryCommand = new RelayCommand<string>(async (args) =>
                {
                    if (CheckLogin)
                    {
                        if (!VipInfo.IsLogin)
                        {
                            Passport.Instance.ShowLoginWindow();
                            return;
                        }
                        await VipInfo.RefreshActiveInfo();

                        if (args == "addpage")
                        {
                            // The "addpage" argument, which ExtractTextSummaryAsync passes after a
                            // deleted-record error, marks a source as present before the history
                            // opens.
                            HasSource = true;
                        }

                        if (CurrentAIVoiceToTextDetail.ISStreamBack)
                        {
                            CurrentAIVoiceToTextDetail.MaxSelectionLimitedCommandImp(Lang.Get("RetryWarning"));
                            return;
                        }
                        HistoryPageVisbility = Visibility.Visible;

                        var dic = new Dictionary<string, string> { { "event_name", "button_click" }, { "button_name", "click_view_list" }, { "page_name", Id } };

                        BehaviorStatistics.RealTimeSetDataNew(dic);
                        // Stops preview playback before the list is shown, then reloads page 1
                        // with the current filter.
                        PlayerVM.PlayerServer?.StopPlay();
                        ExecuteSearchCommand();
                    }
                }));
            }
        }

        private RelayCommand newProjectCommand = null;

        public RelayCommand NewProjectCommand
        {
            get
            {
                // Ignored while isLoading is set; otherwise leaves the history page and resets
                // everything through BackToImport.
                return newProjectCommand ?? (newProjectCommand = new RelayCommand(() =>
                {
                    if (isLoading)
                    {
                        return;
                    }
                    var dic = new Dictionary<string, string> { { "event_name", "button_click" }, { "button_name", "click_new_task" }, { "page_name", Id } };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                    HistoryPageVisbility = Visibility.Collapsed;
                    HasSource = false;
                    BackToImport();
                }));
            }
        }

        private RelayCommand<AIVoiceToTextDetail> exportHistoryItemCommand = null;

        public RelayCommand<AIVoiceToTextDetail> ExportHistoryItemCommand
        {
            get
            {
                // Exports one history record without opening it: the summary is fetched fresh into
                // SunmmaryData first, then ExportAsync runs with the three checkbox flags.
                return exportHistoryItemCommand ?? (exportHistoryItemCommand = new RelayCommand<AIVoiceToTextDetail>(async (args) =>
                {
                    //导出
                    IsButtonClicked = true;

                    AIAudioToTextProcess aiprocess = new AIAudioToTextProcess(Id, args.AudioToTextItem.title,
                        Passport.Instance.ApiToken, "", 0, Lang.GetLangCode(AppSettings.Language));

                    try
                    {
                        var textSummary = await aiprocess.AiTextSummary(args.AudioToTextItem.task_id, args.AudioToTextItem.duration);
                        args.SunmmaryData = textSummary;

                        var result = await args.ExportAsync(IsCheckBoxOne, IsCheckBoxTwo, IsCheckBoxThree);

                        if (result)
                        {
                            CurrentAIVoiceToTextDetail.MaxSelectionLimitedCommandImp(Lang.Get("ExportSuccessfully"));
                        }
                    }
                    catch (Exception e)
                    {
                        log.Error("export history error", e);
                        if (e is WebServerException ex) {
                            BehaviorStatistics.RealTimeSetDataNew(e.Data);
                        }
                    }
                    // Cleared after both success and a caught exception, so later item clicks open
                    // records again.
                    IsButtonClicked = false;
                }));
            }
        }

        private RelayCommand exportDetailCommand = null;

        public RelayCommand ExportDetailCommand
        {
            get
            {
                // Exports the record currently open in the detail view, using the summary already
                // loaded.
                return exportDetailCommand ?? (exportDetailCommand = new RelayCommand(async () =>
                {
                    try
                    {
                        CurrentAIVoiceToTextDetail.IsChoosingPopup = false;
                        // Gives the choice popup 300 ms to close before the export starts.
                        await Task.Delay(300);

                        //导出操作
                        var result = await CurrentAIVoiceToTextDetail.ExportAsync(IsCheckBoxOne, IsCheckBoxTwo, IsCheckBoxThree);
                        if (result)
                        {
                            CurrentAIVoiceToTextDetail.MaxSelectionLimitedCommandImp(Lang.Get("ExportSuccessfully"));
                        }
                    }
                    catch (Exception e)
                    {
                        log.Error("export DetailsPage error", e);
                        if (e is WebServerException ex) {
                            BehaviorStatistics.RealTimeSetDataNew(e.Data);
                        }
                    }
                }));
            }
        }

        private RelayCommand<AIVoiceToTextDetail> retryItemCommandCommand = null;

        public RelayCommand<AIVoiceToTextDetail> RetryItemCommandCommand
        {
            get
            {
                // Polls the server again for a record's task result and shows per-item progress
                // through ItemProgress while it waits.
                return retryItemCommandCommand ?? new RelayCommand<AIVoiceToTextDetail>(async (item) =>
                {
                    item.AudioToTextItem.PogressVisibility = true;
                    ItemProgress = 0;

                    AIAudioToTextProcess aiprocess = new AIAudioToTextProcess(Id, item.AudioToTextItem.title,
                        Passport.Instance.ApiToken, "", 0, Lang.GetLangCode(AppSettings.Language));
                    aiprocess.ProgressCallBack += Aiprocess_ProgressCallBackItem;
                    try
                    {

                        AudioToTextResult result = await aiprocess.GetTaskResult(item.AudioToTextItem.task_id, item.AudioToTextItem.duration);
                        // The record's state is taken from the first item of the returned result.
                        item.AudioToTextItem.state = result.data.items[0].state;
                        item.AudioToTextItem.PogressVisibility = false;
                    }
                    catch (Exception e)
                    {
                        log.Error("retry item error", e);
                        if (e is WebServerException ex) {
                            BehaviorStatistics.RealTimeSetDataNew(e.Data);
                        }
                    }
                });
            }
        }

        /// <summary>
        /// The progress callback is marshalled onto the UI thread with Dispatcher.Invoke before it
        /// touches the bound property.
        /// </summary>
        private void Aiprocess_ProgressCallBackItem(int obj)
        {
            Application.Current.Dispatcher.Invoke(() =>
            {
                ItemProgress = obj;
            });
        }

        /// <summary>
        /// Order of checks: empty list, over three hours, no audio track, then the quota check in
        /// AudioTextConvertlimit. Only after these is the audio extracted and the convert-and-retry
        /// loop entered.
        /// </summary>
        public override async Task ImportFile(List<TrackItem> videoItems)
        {
            await base.ImportFile(videoItems);
            Console.WriteLine("ImportFile");
            // Resets the cancel flag so a cancel from an earlier import does not abort this one.
            isCancel = false;

            var firstItem = videoItems.FirstOrDefault();
            if (firstItem == null)
            {
                log.Info("Video item list is empty");
                return;
            }

            if (videoItems.Count > 0)
            {
                TrackItem Item = videoItems[0];
                // Clip_duration is divided by 1,000,000 to give seconds; for example 5,400,000,000
                // → 5400 s.
                fileDuration = Item.InnerClipTime.Clip_duration * 1.0 / 1000.0 / 1000.0;
            }
            else
            {
                log.Info("Video item list is empty");
                return;
            }

            // The limit is 3 × 60 × 60 = 10800 s; a 10801 s file is rejected with the 3-hour
            // message.
            if (fileDuration > 3 * 60 * 60)
            {
                fileLoad.Close();
                ConvertFailDialog.ShowDialog(string.Format(LangEx.Get("ImportFail2Tip"), 3), "", LangEx.Get("OK"), false);
                return;
            }

            //素材没有音轨时不往下执行
            if (firstItem.Task.AudioCount == 0)
            {
                // The loading dialog opened for the import is closed before each failure dialog so
                // the two do not stack.
                fileLoad.Close();
                ConvertFailDialog.ShowDialog(LangEx.Get("ImportNotAudioFailTip"), "", LangEx.Get("OK"), false);
                return;
            }

            // Zero or less means the user bought points, declined, or is not logged in; a positive
            // value allows the import to go on.
            allowedSeconds = await AudioTextConvertlimit(fileDuration);
            if (allowedSeconds <= 0)
            {
                return;
            }

            FilePath = firstItem.DescriptionBase.FullPath;
            SourceItem = firstItem;

            Stopwatch stopwatch = new Stopwatch();
            if (SourceItem != null)
            {
                stopwatch.Start();
                // Audio extraction runs on the thread pool so the UI stays responsive; its
                // duration is logged in milliseconds.
                string audioPath = await Task.Run(() => AudioHelper.OutputAudio(SourceItem));
                stopwatch.Stop();
                log.InfoFormat($"OutputAudio execution time: {stopwatch.ElapsedMilliseconds} ms");
                Console.WriteLine($"OutputAudio execution time: {stopwatch.ElapsedMilliseconds} ms");

                //开始转文本之前暂停预览
                SetPreview(false, 0);

                // An empty path means extraction failed, and only a failure dialog is shown.
                if (!string.IsNullOrEmpty(audioPath))
                {
                    // The loop repeats only after an exception followed by Retry. A false result
                    // breaks out, and a successful conversion sets HasSource to true in
                    // AIVoiceToTextAsync, which ends the loop.
                    do
                    {
                        try
                        {
                            AudioToTextPogress = 0;
                            var datetime = DateTime.Now;
                            var IsOK = await AIVoiceToTextAsync(audioPath);
                            double dutation = (DateTime.Now - datetime).TotalSeconds;
                            if (IsOK)
                            {
                                // Statistics receive at most the first 1000 characters of the
                                // summary text; a 2500-character summary is cut to 1000.
                                string truncatedText = currentAIVoiceToTextDetail.SunmmaryData.content.Length > 1000 ?
                                    currentAIVoiceToTextDetail.SunmmaryData.content.Substring(0, 1000) : currentAIVoiceToTextDetail.SunmmaryData.content;
                                var dic = new Dictionary<string, string>()
                        {
                            { "event_name", "edit_result"},
                            { "result", "success"},
                            { "func_name", "speech-to-text"},
                            { "filesize", Size.ToString().Replace(",", ".")},
                            { "format", Extention == null ? "null" : Extention.TrimStart('.')},
                            { "time", Duration.ToString().Replace(",", ".")},
                            { "text", truncatedText},
                            { "completeDuration", dutation.ToString()}
                        };
                                BehaviorStatistics.RealTimeSetDataNew(dic);
                                // A new result always opens with hot issues visible.
                                CurrentAIVoiceToTextDetail.IsHotIssueVisible = true;
                            }

                            if (!IsOK)
                            {
                                break;
                            }
                        }
                        catch (Exception e)
                        {
                            log.Error("An error occurred in AI voice to text:", e);
                            fileLoad.Close();
                            dialog?.Close();
                            string message = LangEx.Get("ConvertFail2");
                            var showTry = true;

                            // Server error codes select the message: -8 gives ConvertFail3, -11
                            // gives ConvertFail4 with no retry, the HTTP-style codes and -1 give
                            // ConvertFail5, and any other code keeps ConvertFail2.
                            if (e is WebServerException ex)
                            {
                                BehaviorStatistics.RealTimeSetDataNew(e.Data);
                                switch (ex.ErrorCode)
                                {
                                    case "-8":
                                        message = LangEx.Get("ConvertFail3");
                                        break;

                                    case "-11":
                                        message = LangEx.Get("ConvertFail4");
                                        showTry = false;
                                        break;

                                    case "400":
                                    case "500":
                                    case "502":
                                    case "503":
                                    case "504":
                                    case "-1":
                                        message = LangEx.Get("ConvertFail5");
                                        break;

                                        default:
                                        break;
                                }
                                var dic = new Dictionary<string, string>()
                                    {
                                        { "event_name", "edit_result" },
                                        { "result", "fail" },
                                        { "func_name", "speech-to-text" },
                                        { "reason", e.Message}
                                    };
                                BehaviorStatistics.RealTimeSetDataNew(dic);
                            }

                            if (showTry)
                            {
                                var result = ConvertFailDialog.ShowDialog(message, LangEx.Get("Cancel"), LangEx.Get("Retry"), false);
                                // Cancel or closing the dialog ends the loop; Retry runs the whole
                                // upload and conversion again.
                                if (result == RecCloud.CustomControl.BaseDialogs.DialogResult.NO || result == RecCloud.CustomControl.BaseDialogs.DialogResult.NONE)
                                {
                                    break;
                                }
                            }
                            else
                            {
                                // Failures without retry show a single OK button and stop.
                                ConvertFailDialog.ShowDialog(message, "", LangEx.Get("OK"), false);
                                break;
                            }
                        }
                    } while (!HasSource); //HasSource为用户取消导入
                }
                else
                {
                    fileLoad.Close();
                    var result = ConvertFailDialog.ShowDialog(LangEx.Get("Failed"), LangEx.Get("Cancel"), LangEx.Get("OK"), false);
                }
            }
        }

        /// <summary>
        /// Uploads the extracted audio, starts the conversion task, then fetches text and summary.
        /// Each isCancel check stops the work once the user has closed the progress dialog, and a
        /// true result means the detail was added to history.
        /// </summary>
        private async Task<bool> AIVoiceToTextAsync(string audioPath)
        {
            if (isCancel) { return false; }

            // The title is the source file name with an .mp3 extension, for example C:\v\talk.mp4
            // → talk.mp3.
            Title = Path.GetFileNameWithoutExtension(FilePath) + ".mp3";
            // InitUploadFile sets StatueCode, ReturnState and uniqid, which the steps below read.
            await InitUploadFile(audioPath);

            if (StatueCode == ResultStatue.Oss_Ok)
            {
                var parameters = new Dictionary<string, string>
                {
                    { "event_name", "button_click" },
                    { "button_name", "upload_file_success" },
                    { "page_name", Id },
                    { "filesize", Size.ToString().Replace(",", ".") },
                    { "format", Extention.TrimStart('.') },
                    { "time", Duration.ToString().Replace(",", ".") },
                    { "filename", Path.GetFileNameWithoutExtension(FilePath) },
                    { "video_id", uniqid }
                };
                BehaviorStatistics.RealTimeSetDataNew(parameters);
            }

            // An expired membership ends the attempt with the upload failure handling and no
            // conversion.
            if (StatueCode == ResultStatue.Vip_End)
            {
                fileLoad.Close();
                UploadFailed(ReturnState, VipInfo.RecCloudAccountInfo);
                return false;
            }

            // After a short pause the loading dialog is replaced by the progress dialog that
            // tracks conversion percent.
            await Task.Delay(100);
            fileLoad.Close();
            dialog = new ProgressDialog();

            dialog.SetBinding(ProgressDialog.ProgressProperty,
                new Binding("AudioToTextPogress") { Source = this });
            dialog.Text = LangEx.Get("ExtractingText");
            // Closing the progress window sets isCancel, which the checks after each later await
            // read.
            dialog.Closed += () =>
            {
                isCancel = true;
            };
            dialog.Show();
            // The progress dialog is already shown at this point, so it is closed before this
            // early return.
            if (string.IsNullOrEmpty(uniqid))
            {
                dialog.Close();
                return false;
            }
            string onlyId = uniqid.ToString();
            log.InfoFormat("VoiceToTextUniqueId: {0}.", onlyId);

            string videoName = SourceItem.DescriptionBase.Name;
            // The trial cut from AudioTextConvertlimit is passed as whole seconds, for example
            // 600.0 → 600; it is 0 when no trial applies.
            AIAudioToTextProcess aiprocess = new AIAudioToTextProcess(Id, videoName,
                Passport.Instance.ApiToken, "", (int)ConvertCutDuration, Lang.GetLangCode(AppSettings.Language));

            aiprocess.ProgressCallBack += Aiprocess_ProgressCallBack;
            if (isCancel)
            {
                return false;
            }

            // Starts the server task for the uploaded id and the file's full duration; the
            // returned item becomes the basis of the new detail.
            AudioToTextResult.AudioToTextItem audioToText = await aiprocess.AiAudioToText(onlyId, fileDuration);
            audioToText.title = Title;
            FileTskId = audioToText.task_id;

            var dic = new Dictionary<string, string>()
            {
                { "event_name", "button_click" },
                { "button_name", "real_start_convert" },
                { "page_name", Id },
                { "filesize", Size.ToString().Replace(",", ".") },
                { "format", Extention.TrimStart('.') },
                { "time", Duration.ToString().Replace(",", ".") },
            };
            BehaviorStatistics.RealTimeSetDataNew(dic);
            log.InfoFormat("FileUniqueTaskid: {0}.", audioToText.task_id);

            if (isCancel)
            {
                return false;
            }

            #region 调用GetConversationData以及summary接口

            // The new detail must exist before ExtractTextSummaryAsync, which writes the
            // conversation data into currentAIVoiceToTextDetail.
            CurrentAIVoiceToTextDetail = new AIVoiceToTextDetail(audioToText);

            if (!await ExtractTextSummaryAsync(aiprocess: aiprocess, fileTaskId: FileTskId, fileDuration))
            {
                dialog.Close();
                return false;
            }

            await Task.Delay(100);
            dialog.Close();
            if (isCancel)
            {
                return false;
            }
            // Setting HasSource ends ImportFile's retry loop, and the new result appears first in
            // the history list.
            HasSource = true;
            HistoryItems.Insert(0, currentAIVoiceToTextDetail);
            #endregion 调用GetConversationData以及summary接口
            return true;
        }

        /// <summary>
        /// Fills the current detail in two steps: conversation data (url, content, cover, summary,
        /// paragraphs), then the AI summary. Only summary state 1 counts as success; anything else
        /// or an exception shows a dialog, and Retry calls this method again, repeating both
        /// requests.
        /// </summary>
        private async Task<bool> ExtractTextSummaryAsync(AIAudioToTextProcess aiprocess, string fileTaskId, double fileDuration, bool download = false)
        {
            try {
                //获取可供编辑的文本信息
                var data = await aiprocess.GetConversationDataTask(currentAIVoiceToTextDetail.AudioToTextItem.task_id);
                // The conversation request uses the current detail's task id, while the summary
                // request below uses the fileTaskId argument.
                currentAIVoiceToTextDetail.AudioToTextItem.url = data.url;
                currentAIVoiceToTextDetail.AudioToTextItem.content = data.content;
                currentAIVoiceToTextDetail.AudioToTextItem.cover = data.cover;
                currentAIVoiceToTextDetail.AudioToTextItem.summary = data.summary;
                currentAIVoiceToTextDetail.AudioToTextItem.paragraph = data.paragraph;

                //业务 ： 获取AI助手 章节速览等信息
                var textSummary = await aiprocess.AiTextSummary(fileTaskId, fileDuration);
                if (textSummary.state == 1)
                {
                    // An empty summary is replaced with the DataIsNull text so the view never
                    // shows a blank summary.
                    if (textSummary.summary == "")
                    {
                        textSummary.summary = LangEx.Get("DataIsNull");
                    }
                    currentAIVoiceToTextDetail.SunmmaryData = textSummary;
                    return true;
                }
                // The loading dialog is closed before any failure dialog is shown.
                fileLoad.Close();
                string message = LangEx.Get("ConvertFail2");
                var showTry = true;

                // Summary state -8 selects ConvertFail3; -11 selects ConvertFail4 and offers no
                // retry; any other non-success state keeps ConvertFail2 with retry.
                switch (textSummary.state)
                {
                    case -8:
                        {
                            message = LangEx.Get("ConvertFail3");
                            break;
                        }
                    case -11:
                        {
                            message = LangEx.Get("ConvertFail4");
                            showTry = false;
                            break;
                        }
                }

                if (showTry)
                {
                    var result = ConvertFailDialog.ShowDialog(message, LangEx.Get("Cancel"), LangEx.Get("Retry"), false);
                    if (result == RecCloud.CustomControl.BaseDialogs.DialogResult.YES)
                    {
                        // Each Retry is a recursive call, so repeated retries nest until one
                        // succeeds or the user cancels.
                        return await ExtractTextSummaryAsync(aiprocess, fileTaskId, fileDuration, download);
                    }
                }
                else
                {
                    ConvertFailDialog.ShowDialog(message, "", LangEx.Get("OK"), false);
                }
                return false;
            }
            catch (Exception e) {
                string message = LangEx.Get("ConvertFail2");
                var showTry = true;
                bool isRepull = false;
                if (e is WebServerException ex)
                {
                    BehaviorStatistics.RealTimeSetDataNew(e.Data);
                    // Error 19910 is shown with the HistoryDeledTip message, offers no retry, and
                    // triggers a history reload below.
                    if (ex.ErrorCode == "19910")
                    {
                        message = LangEx.Get("HistoryDeledTip");
                        showTry = false;
                        isRepull = true;
                    }
                }
                fileLoad.Close();
                if (showTry)
                {
                    var result = ConvertFailDialog.ShowDialog(message, LangEx.Get("Cancel"), LangEx.Get("Retry"), false);
                    if (result == RecCloud.CustomControl.BaseDialogs.DialogResult.YES)
                    {
                        return await ExtractTextSummaryAsync(aiprocess, fileTaskId, fileDuration, download);
                    }
                }
                else
                {
                    ConvertFailDialog.ShowDialog(message, "", LangEx.Get("OK"), false);
                }
                // When the record was opened from history, the page is reset and the history
                // reopened so the deleted record disappears from the list.
                if (isRepull && HistoryPageVisbility == Visibility.Visible)
                {
                    BackToImport();
                    AllHistoryCommand?.Execute("addpage");
                }

                return false;
            }
        }

        /// <summary>
        /// A language already in TranslationLangInfo.languages is switched to without a points
        /// check; a new language needs TranslatePointtLimit to return a positive value first. The
        /// translation itself is started on the detail with a fresh cancellation token.
        /// </summary>
        public async void Translate(string lang, int selectedType)
        {
            if (CurrentAIVoiceToTextDetail == null) return;

            bool hasTranslated = false;
            if (CurrentAIVoiceToTextDetail.TranslationLangInfo.languages != null && CurrentAIVoiceToTextDetail.TranslationLangInfo.languages.Contains(lang))
            {
                hasTranslated = true;
            }
            var dic = new Dictionary<string, string> {
                { "event_name", "button_click"},
                { "button_name", hasTranslated? "click_switch_trans" : "click_start_trans"},
                { "trans_view", selectedType==2? "double" : "single" },
                { "trans_lang", lang },
                { "page_name", Id },
                { "task_id", CurrentAIVoiceToTextDetail.AudioToTextItem.task_id } };
            BehaviorStatistics.RealTimeSetDataNew(dic);

            if (!hasTranslated)
            {
                // 获取结果并处理
                int fileDuration = CurrentAIVoiceToTextDetail.AudioToTextItem.duration;
                var time = await TranslatePointtLimit();
                if (time <= 0)
                {
                    return;
                }
            }
            // The popup closes only when translation actually starts; a points failure returns
            // earlier and leaves it open.
            IsTranslationPopup = false;

            // Cancelling the previous token stops the translation already running before the new
            // one starts.
            if (translateTokenSource != null) {
                translateTokenSource.Cancel();
                translateTokenSource.Dispose();
                translateTokenSource = null;
            }
            translateTokenSource = new CancellationTokenSource();
            var token = translateTokenSource.Token;

            CurrentAIVoiceToTextDetail.Translate(lang, selectedType, token);
        }

        /// <summary>
        /// 刷新最新的免费额度时间
        /// </summary>
        public void RreshFreeCovertTip(bool isLogin = true)
        {
            _ = Task.Factory.StartNew(async () => {
                var audioToTextEquity = await AudioToTextEquityServer.GetAudioToTextEquity(
                    Id, Passport.Instance.ApiToken, Lang.GetLangCode(AppSettings.Language));

                Application.Current?.Dispatcher.Invoke(() => {
                    if (audioToTextEquity == null) {
                        ShowFreeConvertTip = false;
                        FreeConvertTip = string.Empty;
                    }
                    else {
                        FreeConvertTip2 = string.Format(LangEx.Get("AudioeEuity1"), (int)(audioToTextEquity.limit_duration / 60));
                        ShowFreeTime = audioToTextEquity.limit_duration > 0;
                        if (!Passport.Instance.IsLogin) {
                            ShowFreeConvertTip = false;
                            FreeConvertTip = string.Empty;
                            return;
                        }
                        if (audioToTextEquity.Limit - audioToTextEquity.Used > 0) {
                            ShowFreeConvertTip = true;
                            FreeConvertTip = string.Format(LangEx.Get("FreeConvertTip"), (int)(audioToTextEquity.limit_duration / 60));
                        }
                        else {
                            ShowFreeConvertTip = false;
                            FreeConvertTip = string.Empty;
                        }
                    }

                });
            });
        }

        /// <summary>
        /// Cancelling the operation also returns the page to its import state.
        /// </summary>
        public override void SwitchCancel()
        {
            base.SwitchCancel();
            BackToImport();
        }

        /// <summary>
        /// Returns the page to its import state: it clears the current result and history, stops
        /// playback, resets paging and progress, cancels any running auto-text and translation, and
        /// refreshes the quota tip.
        /// </summary>
        private void BackToImport()
        {
            //重置信息
            HasSource = false;
            PlayerVM.PlayerServer?.StopPlay();
            foreach (AIVoiceToTextDetail item in HistoryItems)
            {
                // Each record's message list is cleared before the history collection itself is
                // emptied.
                item.MessagesList.Clear();
            }
            HistoryItems.Clear();
            // Assigning an empty filter runs ExecuteSearchCommand through the property setter,
            // which starts a history load.
            RecordFilterText = "";
            CurrentAIVoiceToTextDetail = new AIVoiceToTextDetail(null);
            hasMore = true;
            isLoading = false;
            uniqid = string.Empty;
            AudioToTextPogress = 0;
            historyCurrentPage = 0;
            HistoryPageVisbility = Visibility.Collapsed;
            // Stops any running auto-text job and resets the subtitle state to empty.
            VideoTextHelper.CancelAutoToText();
            Zenvitor.Media.Editing.SubtitleEdit.AssCommon.SetEmptyAss();

            if (translateTokenSource != null)
            {
                translateTokenSource.Cancel();
                translateTokenSource.Dispose();
                translateTokenSource = null;
            }
            RreshFreeCovertTip(true);
        }

        /// <summary>
        /// 预览处理
        /// </summary>
        /// <param name="playing">是否播放</param>
        /// <param name="progress">播放进度,百分比</param>
        public void SetPreview(bool playing, double progress)
        {
            // Passes the stored source track to the player service together with the requested
            // play state and percentage.
            PlayerService.Preview(SourceItem, playing, progress, 1);
        }

        /// <summary>
        /// Assigned directly, unlike the per-item callback, which goes through Dispatcher.Invoke.
        /// </summary>
        private void Aiprocess_ProgressCallBack(int pogress)
        {
            AudioToTextPogress = pogress;
        }

        /// <summary>
        /// Starts a fresh search: bumping searchVersion makes any in-flight load discard its
        /// result, and clearing IsLoadingData lets the new load pass the guard in LoadHistoryData.
        /// </summary>
        private void ExecuteSearchCommand()
        {
            searchVersion++;
            historyCurrentPage = 1;
            hasMore = true;
            IsLoadingData = false;
            HistoryItems.Clear();
            CurrentAIVoiceToTextDetail = new AIVoiceToTextDetail(null);
            LoadHistoryData(true, RecordFilterText);
        }

        /// <summary>
        /// Loads one page of history and appends it. The guard blocks overlapping loads and loads
        /// past the last page, and the captured version drops results from a superseded search.
        /// </summary>
        public async void LoadHistoryData(bool useRecordFilter = false, string recordFilterText = "")
        {
            if (IsLoadingData || !hasMore) return;  // 防止重复加载
            IsLoadingData = true;
            int version = searchVersion;

            try
            {
                if (hasMore)
                {
                    shouldResetScrollPosition = true;
                    string filterText = useRecordFilter ? recordFilterText : "";
                    var result = await allHistory.AllHistoryRequest(Passport.Instance.ApiToken, filterText, historyCurrentPage);
                    if (version != searchVersion) return;

                    if (result.items != null)
                    {
                        if (result.items != null)
                        {
                            // Items already in the list (same id) are skipped, and the rest of the
                            // page is ordered by updated_at, newest first.
                            var newItems = result.items
                                  .Where(item => !HistoryItems.Any(h => h.AudioToTextItem.id.Equals(item.id)))
                                  .Select(item => new AIVoiceToTextDetail(item))
                                  .OrderByDescending(item => item.AudioToTextItem.updated_at)
                                  .ToList();

                            // Items are added on the UI thread because HistoryItems is bound to
                            // the view.
                            Application.Current.Dispatcher.Invoke(() =>
                            {
                                foreach (var item in newItems)
                                {
                                    HistoryItems.Add(item);
                                }
                            });

                            historyCurrentPage++;
                            // Example: page 2 with 20 per page and a count of 45 gives 40 < 45, so
                            // more pages remain; page 3 gives 60 ≥ 45, so loading stops.
                            hasMore = (result.page * result.per_page) < result.count;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error occurred: " + ex.Message);
                if (ex is WebServerException webex) {
                    BehaviorStatistics.RealTimeSetDataNew(webex.Data);
                }
            }
            finally
            {
                // A superseded load leaves the flag alone, because the newer search now owns it.
                if (version == searchVersion)
                {
                    IsLoadingData = false;
                }
            }
        }

        /// <summary>
        /// 根据素材长度和权益情况返回素材可转转文本的操作方式
        /// </summary>
        /// <param name="seconds">当前音频的时长</param>
        /// <returns>返回素材可截取的时长</returns>
        public async Task<double> AudioTextConvertlimit(double seconds)
        {
            // The trial cut is reset each time and is set again only when the user picks the trial
            // button.
            ConvertCutDuration = 0;
            double allowedSeconds = seconds; // 记录截取后的秒数 

            //1.登录
            if (VipInfo.IsLogin)
            {
                // 2.是VIP账户
                int reccloudPoints = 0;
                if (VipInfo.RecCloudAccountInfo != null && VipInfo.RecCloudAccountInfo.Points != null) // RecCloudVip 会员账号
                {
                    // Available points are permanent plus bonus points; accounts without point
                    // info count as 0.
                    reccloudPoints = VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus;
                    audioToTextConvertlimitTimes = Convert.ToInt64(VipInfo.RecCloudAccountInfo.SubtitleAudioDurationInfo.Total - VipInfo.RecCloudAccountInfo.SubtitleAudioDurationInfo.Used);
                }
                else
                {
                    reccloudPoints = 0;
                }

                AudioToTextEquity audioToTextEquity = null;
                try
                {
                    audioToTextEquity = await AudioToTextEquityServer.GetAudioToTextEquity(
                        Id, Passport.Instance.ApiToken, Lang.GetLangCode(AppSettings.Language));
                }
                catch (Exception e) {
                    if (e is WebServerException ex) {
                        BehaviorStatistics.RealTimeSetDataNew(e.Data);
                    }
                }

                // If the quota request failed, a default quota object is used so the checks below
                // still run.
                if (audioToTextEquity == null)
                {
                    audioToTextEquity = new AudioToTextEquity();
                }

                // A missing or non-positive price counts as 1 point-minute, which also avoids
                // dividing by zero in the deduction estimate.
                int price = audioToTextEquity.Price <= 0 ? 1 : audioToTextEquity.Price;
                audioToTextConvertlimitTimes = reccloudPoints * price * 60;
                log.Info($"ConvertlimitTimes_point:{reccloudPoints}"); //ConvertlimitTimes:额度总大小

                //音频长度大于剩余额度
                if (seconds > audioToTextConvertlimitTimes)
                {
                    allowedSeconds = audioToTextConvertlimitTimes;
                }

                // A trial is available while the server's used count is below its limit.
                var hasTry = audioToTextEquity.Limit- audioToTextEquity.Used> 0;

                if (audioToTextConvertlimitTimes <= 0 || allowedSeconds < seconds)
                {
                    //剩余转文本时长为0
                    if (hasTry)
                    {
                        // A file that fits within the trial duration converts in full with no
                        // dialog, and ConvertCutDuration stays 0.
                        if (seconds <= audioToTextEquity.limit_duration && audioToTextEquity.limit_duration > 0)
                        {
                            return seconds;
                        }
                    }

                    // The loading dialog is closed so the purchase dialog is not hidden behind it.
                    fileLoad.CloseDialog();
                    await Task.Delay(100);

                    // Trial length in whole minutes, rounded up; for example 90 s → 2.
                    var trialTime = Math.Ceiling(audioToTextEquity.limit_duration / 60);
                    string convertTip = string.Format(LangEx.Get("PointDeficiencyTip"), trialTime.ToString());
                    if (!hasTry)
                    {
                        convertTip = LangEx.Get("PointsLackTip");
                    }

                    // Estimated points: for example 900 s at price 2 gives 900 / 60 / 2 = 7.5,
                    // rounded up to 8.
                    convertTip = convertTip + "\n\n" + string.Format(LangEx.Get("EstimatedDeduction"), Math.Ceiling(seconds / 60 / price));
                    convertTip = convertTip + "\n" + string.Format(LangEx.Get("Remaining2Points"), reccloudPoints) + "\n";
                    var dic = new Dictionary<string, string> { { "event_name", "pop_show" }, { "pop_show", "pop_name" }, { "pop_name", "point_not_enough_dialog" },{ "page_name", "speech-to-text" } };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                    
                    // Reset so that a dialog dismissed without either callback counts as cancel.
                    closeType = 0;
                    
                    MessageDialogHelper.ShowCancel(LangEx.Get("Tips"), convertTip,
                    LangEx.Get("Buy"),
                    hasTry ? string.Format(LangEx.Get("TrialTimeTip"), trialTime.ToString()) : LangEx.Get("Cancel"),
                    () =>
                    {
                        closeType = 1;
                        return VipInfo.DoPurchase("AI");
                    }, () =>
                    {
                        // The second button means trial when one is available and plain cancel
                        // otherwise.
                        closeType = hasTry ? 2 : 0;
                        return true;
                    });

                    switch (closeType)
                    {
                        case 1:
                            // After a purchase the account is refreshed but this import still
                            // stops; the user must import again.
                            await VipInfo.RefreshActiveInfo();
                            return 0;

                        case 2:
                            // The trial converts only trialTime minutes, for example 2 → 120 s. A
                            // new loading dialog is opened because the old one was closed above
                            // and ImportFile closes fileLoad again later.
                            ConvertCutDuration = trialTime * 60;
                            fileLoad = new FileLoadDialog();
                            fileLoad.ShowLoadingDialog(LangEx.Get("Exporting"), false);
                            return trialTime * 60;
                    }

                    return 0;
                }
                return allowedSeconds;
            }
            else
            {
                //不登录直接提示
                if (!await VipInfo.ShowActiveLimited(LangEx.Get("PleaseOpenVipToOutput")))
                {
                }

                return 0;
            }
        }

        /// <summary>
        /// Points-to-seconds check at a given price, truncated to whole seconds: 3 points at price
        /// 2 give 3 × 60 / 2 = 90 s. Returns the requested seconds if they fit; otherwise it offers
        /// a purchase and returns 0.
        /// </summary>
        public async Task<double> PointtLimit(double seconds, int price = 1)
        {
            double allowedSeconds = seconds;

            //1.登录
            if (VipInfo.IsLogin)
            {
                // 2.是VIP账户
                int reccloudPoints = 0;
                if (VipInfo.RecCloudAccountInfo != null && VipInfo.RecCloudAccountInfo.Points != null) // RecCloudVip 会员账号
                {
                    reccloudPoints = VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus;
                    audioToTextConvertlimitTimes = Convert.ToInt64(VipInfo.RecCloudAccountInfo.SubtitleAudioDurationInfo.Total - VipInfo.RecCloudAccountInfo.SubtitleAudioDurationInfo.Used);
                }
                else
                {
                    reccloudPoints = 0;
                }

                audioToTextConvertlimitTimes = (int)(reccloudPoints * 60.0 / price);
                log.Info($"ConvertlimitTimes_point:{reccloudPoints}"); //ConvertlimitTimes:额度总大小

                //音频长度大于剩余额度
                if (seconds > audioToTextConvertlimitTimes)
                {
                    allowedSeconds = audioToTextConvertlimitTimes;
                }

                if (audioToTextConvertlimitTimes <= 0 || allowedSeconds < seconds)
                {
                    //剩余转文本时长为0
                    fileLoad.CloseDialog();
                    await Task.Delay(100);
                    // The account info is refreshed only if the purchase dialog reports a
                    // purchase; 0 is returned either way.
                    if (MessageDialogHelper.ShowCancel(LangEx.Get("Tips"), LangEx.Get("PointsLackTip") + "\n"
                        + string.Format(LangEx.Get("RemainingPoints"), reccloudPoints),
                        LangEx.Get("Buy"),
                        () => VipInfo.DoPurchase("AI")))
                    {
                        await VipInfo.RefreshActiveInfo();
                    }

                    return 0;
                }
                return allowedSeconds;
            }
            else
            {
                //不登录直接提示
                if (!await VipInfo.ShowActiveLimited(LangEx.Get("PleaseOpenVipToOutput")))
                {
                }

                return 0;
            }
        }

        /// <summary>
        /// Translation needs at least 2 points: it returns 2 when the user has enough, and 0 after
        /// a purchase prompt or the not-logged-in prompt.
        /// </summary>
        public async Task<double> TranslatePointtLimit()
        {
            //1.登录
            if (VipInfo.IsLogin)
            {
                // 2.是VIP账户
                int reccloudPoints = 0;
                if (VipInfo.RecCloudAccountInfo != null && VipInfo.RecCloudAccountInfo.Points != null) // RecCloudVip 会员账号
                {
                    reccloudPoints = VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus;
                    audioToTextConvertlimitTimes = Convert.ToInt64(VipInfo.RecCloudAccountInfo.SubtitleAudioDurationInfo.Total - VipInfo.RecCloudAccountInfo.SubtitleAudioDurationInfo.Used);
                }
                else
                {
                    reccloudPoints = 0;
                }

                if (reccloudPoints < 2)
                {
                    await Task.Delay(100);
                    if (MessageDialogHelper.ShowCancel(LangEx.Get("Tips"), LangEx.Get("PointsLackTip") + "\n"
                        + string.Format(LangEx.Get("RemainingPoints"), reccloudPoints),
                        LangEx.Get("Buy"),
                        () => VipInfo.DoPurchase("AI")))
                    {
                        await VipInfo.RefreshActiveInfo();
                    }

                    return 0;
                }
                return 2;
            }
            else
            {
                //不登录直接提示
                if (!await VipInfo.ShowActiveLimited(LangEx.Get("PleaseOpenVipToOutput")))
                {
                }
                return 0;
            }
        }

        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(AIVoiceToTextViewModel));
    }
}
