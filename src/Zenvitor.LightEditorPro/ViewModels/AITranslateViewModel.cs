/*
 * Drives an AI translation screen that moves between a function-select view, one of two
 * translation sub-view-models (video and text), and a paged history list of translation records
 * fetched from a web server. Commands bound from the view route here. Choosing a function or
 * opening a history record sets CurrentFunction, starts its player with InitPlayerServer(1) and
 * calls EnterIntoFunction. Entering the history page resets state through SetDefault and then
 * loads page one. Paging, filtering, selection counting, deletion, retries and re-runs all update
 * the shared TranslateRecords collection, and a background poll refreshes unfinished records every
 * three seconds while the history page is visible.
 */
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.LightEditorPro.Extensions;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.UI.Prompts;
using GalaSoft.MvvmLight.Command;
using MvvmDialogs;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Model;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Xceed.Wpf.Toolkit;

namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>
    /// Owns both translation sub-view-models and the history state; its overrides of NeedCancel,
    /// SwitchCancel and EnterIntoFunction pass the work on to the two children or reset the
    /// history.
    /// </summary>
    internal class AITranslateViewModel : VideoOperateViewModel
    {
        public VideoTranslateViewModel VideoTranslateVM { get; set; }
        public TextTranslateViewModel TextTranslateVM { get; set; }

        private TranslateBaseViewModel currentFunction;
        /// <summary>
        /// Holds VideoTranslateVM or TextTranslateVM once a function or history record is chosen;
        /// the field starts as null, which is why several callers use ?. on it.
        /// </summary>
        public TranslateBaseViewModel CurrentFunction
        {
            get
            {
                return currentFunction;
            }
            set { Set(nameof(CurrentFunction), ref currentFunction, value); }
        }

        /// <summary>
        /// Read from the passport singleton on every access, so each server call here sends the
        /// token current at that moment.
        /// </summary>
        public string ApiToen
        {
            get { return Passport.Instance.ApiToken; }
        }

        /// <summary>
        /// Collapsed hides the history list; LoadTranslateRecords and the progress poll both stop
        /// doing work when it is not Visible.
        /// </summary>
        public Visibility HistoryPageVisbility
        {
            get { return historyPageVisbility; }
            set { Set(ref historyPageVisbility, value); }
        }

        public bool ShowFunctionSelect
        {
            get { return showFunctionSelect; }
            set { Set(nameof(ShowFunctionSelect), ref showFunctionSelect, value); }
        }

        public ObservableCollection<TranslateRecord> TranslateRecords { get; set; } = new ObservableCollection<TranslateRecord>();

        /// <summary>
        /// When true, the next poll round queries every record in the list whatever its state; the
        /// poll clears it right after building that round's id list.
        /// </summary>
        private bool isDirectRefreshRecordsProgress = false;
        /// <summary>
        /// Stops a second polling loop from starting while one runs; the loop clears it on normal
        /// exit and SetDefault also clears it.
        /// </summary>
        private bool isRefreshRecordsProgress = false;
        /// <summary>
        /// hasMore and historyCurrentPage form the paging cursor: pages start at 1 and advance only
        /// on non-initial loads while hasMore is true.
        /// </summary>
        private bool hasMore = true;
        private int historyCurrentPage = 1;
        /// <summary>
        /// Set while a history request is in flight so that a non-initial load does not start on
        /// top of another.
        /// </summary>
        public bool isLoading = false;

        private Visibility historyPageVisbility = Visibility.Collapsed;

        private bool showFunctionSelect = true;

        private int recordColumns = 3;
        public int RecordColumns
        {
            get
            {
                return recordColumns;
            }
            set { Set(nameof(RecordColumns), ref recordColumns, value); }
        }

        private bool hasRecordSelected = false;
        public bool HasRecordSelected
        {
            get
            {
                return hasRecordSelected;
            }
            set { Set(nameof(HasRecordSelected), ref hasRecordSelected, value); }
        }

        private int recordSelectedCount = 0;
        public int RecordSelectedCount
        {
            get
            {
                return recordSelectedCount;
            }
            // Assigning the count also derives HasRecordSelected, so callers only ever set the
            // count.
            set
            {
                Set(nameof(RecordSelectedCount), ref recordSelectedCount, value);
                this.HasRecordSelected = value > 0;
            }
        }


        private bool isLoadingReocrds = false;
        public bool IsLoadingReocrds
        {
            get
            {
                return isLoadingReocrds;
            }
            set { Set(nameof(IsLoadingReocrds), ref isLoadingReocrds, value); }
        }

        private List<string> SelectedRecordTaskids { get; set; } = new List<string>();
        private string recordFilterText = "";
        public string RecordFilterText
        {
            get
            {
                return recordFilterText;
            }
            set { Set(ref recordFilterText, value); }
        }


        public RelayCommand<object> RetryTranslateCommand { get; private set; }
        public RelayCommand SearchCommand { get; private set; }
        public ICommand ClickRecordItemCommand { get; private set; }
        public RelayCommand BackCommand { get; private set; }
        public RelayCommand NewProjectCommand { get; private set; }
        public RelayCommand RecordEnterCommand { get; private set; }
        public RelayCommand<object> RecordClickCommand { get; private set; }
        public AsyncRelayCommand<object> DeleteRecordCommand { get; private set; }
        public RelayCommand<object> RecordCheckCommand { get; private set; }
        public RelayCommand<object> PopupRecordDeleteCommand { get; private set; }
        public RelayCommand<object> FunctionSelectCommand { get; private set; }
        public RelayCommand<object> RefreshRecordCommand { get; private set; }

        /// <summary>
        /// Each child receives a back-reference to this instance before the commands are wired.
        /// </summary>
        public AITranslateViewModel()
        {
            VideoTranslateVM = new VideoTranslateViewModel() { AITranslateVM = this };
            TextTranslateVM = new TextTranslateViewModel() { AITranslateVM = this };


            RecordEnterCommand = new RelayCommand(RecordEnterCommandImpl);
            RecordClickCommand = new RelayCommand<object>(RecordClickCommandImpl);
            BackCommand = new RelayCommand(BackCommandImpl);
            NewProjectCommand = new RelayCommand(NewProjectCommandImpl);
            DeleteRecordCommand = new AsyncRelayCommand<object>(DeleteRecordCommandImpl);
            ClickRecordItemCommand = new RelayCommand<object>(ClickRecordItemCommandImpl);
            RecordCheckCommand = new RelayCommand<object>(RecordCheckCommandImpl);
            PopupRecordDeleteCommand = new RelayCommand<object>(PopupRecordDeleteCommandImpl);
            SearchCommand = new RelayCommand(SearchCommandImpl);
            RetryTranslateCommand = new RelayCommand<object>(RetryTranslateCommandImpl);
            FunctionSelectCommand = new RelayCommand<object>(FunctionSelectCommandImpl);
            RefreshRecordCommand = new RelayCommand<object>(RefreshRecordCommandImpl);
        }

        /// <summary>
        /// A null or "0" argument picks the video editor, "1" the text editor, and "2" shows a
        /// not-available notice and stays on the selection screen; any other value changes nothing.
        /// </summary>
        private void FunctionSelectCommandImpl(object param)
        {
            string index = Convert.ToString(param ?? "0");
            switch (index)
            {
                case "0":
                    this.CurrentFunction = VideoTranslateVM; break;
                case "1":
                    this.CurrentFunction = TextTranslateVM; break;
                case "2":
                    MessageDialogHelper.ShowCancel("", LangEx.Get("NoFunctionTip"), LangEx.Get("IKnow"), LangEx.Get("UrgentTip"));
                    ShowFunctionSelect = true;
                    return;
                default:
                    break;
            }
            // Only a real switch starts the player and leaves the selection screen; the player is
            // initialised before EnterIntoFunction runs.
            if (index == "0" || index == "1")
            {
                this.CurrentFunction.PlayerVM.InitPlayerServer(1);
                this.CurrentFunction.EnterIntoFunction();
                this.ShowFunctionSelect = false;
            }
        }

        /// <summary>
        /// Re-runs a history record after the user confirms and the account has enough points, then
        /// forces a poll so the new progress shows.
        /// </summary>
        private async void RefreshRecordCommandImpl(object param)
        {
            var record = param as TranslateRecord;
            if (record != null)
            {
                // price is treated by EquityLimit as points per started minute: a 90 second record
                // is estimated at ceil(1.5) * 6 = 12 points.
                int price = 6;
                var closeType = 0;

                // The localised tip takes the price as its placeholder, and every '#' in it
                // becomes a line break.
                var message = string.Format(LangEx.Get("RefreshRecordTip"), price).Replace("#", "\n");
                MessageDialogHelper.ShowCancel("", message, LangEx.Get("RefreshRighNow"), LangEx.Get("Cancel"), () =>
                {
                    closeType = 1;
                    return true;
                });
                // closeType becomes 1 only when the confirm callback ran while the dialog was
                // shown; cancelling leaves it 0 and nothing is sent.
                if (closeType == 1)
                {
                    //检查权益是否有足够的rec点
                    var canRefresh = await EquityLimit(price, record.Duration);
                    if (canRefresh)
                    {

                        // The fields are sent as shown; their meaning is defined by the server,
                        // and SourceParam comes from the video translate server helper.
                        var requestData = new { taskid = record.TaskId, type = 1, split_mode = 1, sourceparam = VideoTranslateServer.SourceParam, sample_rate = 1 };
                        string retryTaskid = await VideoTranslateServer.CreateRefreshRecordTask(requestData, ApiToen);
                        // A non-empty id means the task was accepted; the direct flag makes the
                        // next round query every listed record, so the re-run is picked up even
                        // before its state matches the unfinished filter.
                        if (!string.IsNullOrEmpty(retryTaskid))
                        {
                            isDirectRefreshRecordsProgress = true;
                            RefreshRecordsProgressState();
                        }
                    }
                }

                
            }
        }


        /// <summary>
        /// Opens a history record in the matching editor. Records with Version 0 are ignored; the
        /// poll fills in Version once a task reaches step 30 at 100 percent. A null argument throws
        /// inside the try and takes the catch path.
        /// </summary>
        private async void ClickRecordItemCommandImpl(object obj)
        {
            var record = obj as TranslateRecord;
            try
            {
                if (record.Version != 0)
                {
                    var identifications = new List<int>() { 0, 1, 2 };// 识别出性别 0是男 1是女 2是文字稿
                    // Values outside 0 to 2 cannot be opened here and only produce an info
                    // message.
                    if (!identifications.Contains(record.speaker_identification))
                    {
                        MessageDialogHelper.ShowInfo(LangEx.Get("HistoryRecordTip"));
                        return;
                    }


                    // The history page is hidden first; if loading fails it is made visible again
                    // so the user lands back on the list.
                    this.HistoryPageVisbility = Visibility.Collapsed;
                    this.ShowFunctionSelect = false;
                    if (record.speaker_identification == 2)
                    {
                        this.CurrentFunction = TextTranslateVM;
                    }
                    else
                    {
                        this.CurrentFunction = VideoTranslateVM;
                    }
                    CurrentFunction.PlayerVM.InitPlayerServer(1);
                    CurrentFunction.EnterIntoFunction();

                    bool success = await CurrentFunction.LoadVideoTranslateInfo(record.TaskId);
                    if (success == false)
                    {
                        HistoryPageVisbility = Visibility.Visible;
                        return;
                    }
                    // After a successful load the history rows are dropped; RecordEnterCommand
                    // reloads them when the user returns.
                    TranslateRecords.Clear();
                }
            }
            catch (Exception ex)
            {
                // Any failure empties the player and shows history again; every exception is
                // logged, and web-server exceptions are also sent to statistics.
                CurrentFunction?.SetPlayerServerEmpty();
                HistoryPageVisbility = Visibility.Visible;
                if (ex is WebServerException wex)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
                log.Error("ClickRecordItemCommandImpl error", ex);
            }
        }


        /// <summary>
        /// Opens the history page, asking for login first and doing nothing else if the user is not
        /// logged in.
        /// </summary>
        private void RecordEnterCommandImpl()
        {
            if (!VipInfo.IsLogin)
            {
                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLoginWindow();
                return;
            }

           // SetDefault collapses the history page, so Visible must be set again before
           // LoadTranslateRecords, which returns early while collapsed.
           this.SetDefault();
            this.ShowFunctionSelect = false;
            CurrentFunction?.SetPlayerServerEmpty();
            CurrentFunction?.RecordEnter();

            HistoryPageVisbility = Visibility.Visible;
            LoadTranslateRecords(true);
        }

        private async void RecordClickCommandImpl(object obj)
        {
            var record = obj as TranslateRecord;
            if (record != null)
            {
                
            }
        }

        /// <summary>
        /// Going back is the same as starting a new project.
        /// </summary>
        private void BackCommandImpl()
        {
            NewProjectCommand?.Execute(null);
        }

        /// <summary>
        /// Returns to the function-select screen and resets both children, not only the current
        /// one, so neither keeps a loaded task.
        /// </summary>
        private void NewProjectCommandImpl()
        {
            HistoryPageVisbility = Visibility.Collapsed;
            ShowFunctionSelect = true;
            CurrentFunction?.SetPlayerServerEmpty();
            VideoTranslateVM.NewProject();
            TextTranslateVM.NewProject();
        }

        /// <summary>
        /// Has two paths. With nothing checked, the passed record is deleted alone. With any record
        /// checked, the argument is ignored and all checked records are deleted together.
        /// PopupRecordDeleteCommand passes null and relies on the second path.
        /// </summary>
        private async Task DeleteRecordCommandImpl(object obj)
        {
            var record = obj as TranslateRecord;
            if (record != null && !HasRecordSelected)
            {
                // A count above 1 adds an extra warning line; a failed lookup returns 1, so no
                // warning appears.
                var count = await GetRecordAssociation(record.TaskId);
                var message = LangEx.Get("DeleteRecordTip") + '\n' + LangEx.Get("DeleteRecordTip2") + '\n';
                var message2 = "";
                if (count > 1)//存在翻译记录
                {
                    message2 = LangEx.Get("DeleteRecordTip3") + '\n';
                }

                // Item1 is the confirmation and Item2 is the "only delete current" checkbox, which
                // starts from the saved setting.
                var result = MessageDialogHelper.ShowCancelWithCheck(LangEx.Get("Tips"), message, LangEx.Get("OnlyDelCurrent"), null, null, 550, AppSettings.IsTranslateDelChecked, message2);
                if (result.Item1)
                {
                    try
                    {
                        // A checked box maps to type 0, and the record is then removed from the
                        // local list; unchecked maps to type 1, and the history is then reloaded
                        // from the server instead of being patched locally.
                        var type = result.Item2 ? 0 : 1;
                        await VideoTranslateServer.DeleteRecord(record.TaskId, type, ApiToen);
                        if (type == 0)//仅删除当前版本记录
                        {
                            TranslateRecords.Remove(record);
                        }
                        else
                        {
                            RecordEnterCommand?.Execute(null);
                        }

                    }
                    catch (Exception ex)
                    {
                        if (ex is WebServerException wex)
                        {
                            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                            log.Error("delete record error", ex);
                        }

                    }
                }
                // The checkbox choice is saved even when the dialog is cancelled.
                AppSettings.IsTranslateDelChecked = result.Item2;
                return;
            }

            if (HasRecordSelected)
            {
                // Ids of all checked records go to the server in one request.
                var taskIds = TranslateRecords.Where(o => o.IsSelected).Select(o => o.TaskId).ToList();
                var message = LangEx.Get("DeleteRecordTip") + '\n' + LangEx.Get("DeleteRecordTip2") + '\n';
                var result = MessageDialogHelper.ShowCancelWithCheck(LangEx.Get("Tips"), message, LangEx.Get("OnlyDelCurrent"), null, null, 550, AppSettings.IsTranslateDelChecked, "");

                if (result.Item1)
                {
                    try
                    {
                        var type = result.Item2 ? 0 : 1;
                        await VideoTranslateServer.DeleteRecords(taskIds, type, ApiToen);
                        if (type == 0)//仅删除当前版本记录
                        {
                            taskIds.ForEach(o =>
                            {
                                // FirstOrDefault yields null for an id no longer in the list, and
                                // Remove then returns false without changing anything.
                                TranslateRecords.Remove(TranslateRecords.FirstOrDefault(p => p.TaskId == o));
                            });

                        }
                        else
                        {
                            RecordEnterCommand?.Execute(null);
                        }
                        // The count is taken again from the list after removals, so
                        // HasRecordSelected follows.
                        RecordSelectedCount = TranslateRecords.Count(o => o.IsSelected);
                    }
                    catch (Exception ex)
                    {
                        if (ex is WebServerException wex)
                        {
                            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                            log.Error("delete record error", ex);
                        }
                    }
                }
                AppSettings.IsTranslateDelChecked = result.Item2;
            }
        }


        /// <summary>
        /// Toggles one record's check mark, then counts again across the whole list instead of
        /// adding or subtracting one.
        /// </summary>
        private void RecordCheckCommandImpl(object obj)
        {
            TranslateRecord record = obj as TranslateRecord;
            if (record != null)
            {
                record.IsSelected = !record.IsSelected;
                RecordSelectedCount = TranslateRecords.Count(o => o.IsSelected);
            }
        }

        /// <summary>
        /// 0 deletes the checked records through DeleteRecordCommand when any exist; 1 unchecks
        /// them all and counts again; other values do nothing.
        /// </summary>
        private void PopupRecordDeleteCommandImpl(object obj)
        {
            var opera = Convert.ToInt32(obj ?? 0);
            switch (opera)
            {
                case 0:
                    {
                        var selectedRecords = TranslateRecords.Where(o => o.IsSelected).ToList();
                        if (selectedRecords.Count > 0)
                        {
                            DeleteRecordCommand?.Execute(null);
                        }
                        break;
                    }
                case 1:
                    {
                        var selectedRecords = TranslateRecords.Where(o => o.IsSelected).ToList();
                        selectedRecords.ForEach(o => o.IsSelected = false);
                        RecordSelectedCount = TranslateRecords.Count(o => o.IsSelected);
                        break;
                    }
                default:
                    break;
            }
        }

        /// <summary>
        /// Searching restarts at page 1 with the current filter text.
        /// </summary>
        private async void SearchCommandImpl()
        {
            await LoadTranslateRecords(true);
        }

        /// <summary>
        /// speaker_identification 2 routes to the text editor and any other value to video. Success
        /// forces a poll over every record, Exception reloads the history page, and other states
        /// leave the list as it is.
        /// </summary>
        private async void RetryTranslateCommandImpl(object obj)
        {
            var record = obj as TranslateRecord;
            TranslateBaseViewModel current;
            if (record.speaker_identification == 2)
            {
                current = TextTranslateVM;
            }
            else
            {
                current = VideoTranslateVM;
            }
            var result = await current.RetryTranslate(record);

            switch (result)
            {
                case TaskState.Success:
                    {
                        isDirectRefreshRecordsProgress = true;
                        this.RefreshRecordsProgressState();
                        break;
                    }
                case TaskState.Exception:
                    RecordEnterCommand?.Execute(null);
                    break;
            }
        }

        /// <summary>
        /// Does nothing unless the history page is showing. isInit restarts at page 1 and replaces
        /// the list; otherwise the next page is appended, skipping TaskIds already present.
        /// Example: after page 1, a later call moves historyCurrentPage to 2 and adds only the ids
        /// not yet listed.
        /// </summary>
        public async Task LoadTranslateRecords(bool isInit)
        {
            if (HistoryPageVisbility == Visibility.Collapsed)
            {
                return;

            }

            if (isInit)
            {
                this.hasMore = true;
                this.historyCurrentPage = 1;
            }
            else
            {
                if (!hasMore || isLoading)//没有更多数据加载 第一次加载时，busy为空不会进入
                {
                    return;
                }
                this.historyCurrentPage++;
            }
            isLoading = true;
            this.IsLoadingReocrds = true;
            // The filter is trimmed, so leading or trailing spaces do not change the query.
            var result = await GetTranslateRecords(historyCurrentPage, this.RecordFilterText.Trim());

            // A null result, from an empty response or a caught exception, leaves the list and
            // hasMore as they were, but the loading flags are still cleared below.
            if (result != null)
            {
                var records = result.items;
                if (records != null)
                {
                    if (isInit)
                    {
                        this.TranslateRecords.Clear();
                        records.ForEach((item) =>
                        {
                            TranslateRecords.Add(item);
                        });
                    }
                    else
                    {
                        records.ForEach((item) =>
                        {
                            if (!TranslateRecords.Any(o => o.TaskId == item.TaskId))
                            {
                                this.TranslateRecords.Add(item);
                            }
                        });
                    }
                    // The poll starts after each load so that records arriving unfinished begin
                    // updating.
                    RefreshRecordsProgressState();
                }
                // When items is null, hasMore becomes false and paging stops. hasMore compares only
                // this page's count with total_count.
                hasMore = records != null && records.Count < result.total_count;
            }
            // Taken again after every load because replacing or appending rows changes which
            // records are checked.
            RecordSelectedCount = TranslateRecords.Count(o => o.IsSelected);
            isLoading = false;
            this.IsLoadingReocrds = false;
        }

        /// <summary>
        /// Starts one background loop that polls progress every 3000 ms. Each round collects the
        /// records that are still running, or every record after a direct refresh request, sends
        /// their ids in one request and applies the returned step, progress and state. The loop
        /// ends when a round finds no ids or the history page is collapsed.
        /// </summary>
        public void RefreshRecordsProgressState()
        {
            if (HistoryPageVisbility != Visibility.Visible || isRefreshRecordsProgress)// 界面不是历史记录列表 || 正在刷新
            {
                return;
            }
            isRefreshRecordsProgress = true;
            Task.Run(async () =>
                {
                    try
                    {
                        int count = -1;
                        do
                        {
                            if (HistoryPageVisbility != Visibility.Visible)
                            {
                                return;
                            }
                            // Example: Step 30, Progress 40, State 0 is polled; a record with
                            // State 1, a negative State or Progress 100 is skipped unless the
                            // direct flag is set.
                            var taskids = TranslateRecords.Where(p => (p.Step <= 30 && p.Progress < 100 && p.State >= 0 && p.State != 1) || isDirectRefreshRecordsProgress).Select(o => o.TaskId).ToList();
                            // The direct flag covers one round only.
                            isDirectRefreshRecordsProgress = false;

                            count = taskids.Count;
                            if (count > 0)
                            {
                                var result = await VideoTranslateServer.GetTranslateProgressTaskResult(taskids, ApiToen);
                                if (result != null)
                                {
                                    result.items.ForEach(item =>
                                    {
                                        // Record properties bound to the view are changed through
                                        // the application dispatcher.
                                        System.Windows.Application.Current.Dispatcher.Invoke(() =>
                                        {
                                            var record = TranslateRecords.FirstOrDefault(o => o.TaskId == item.task_id);

                                            if (record != null)
                                            {
                                                record.Step = Convert.ToInt32(item.step);
                                                record.Progress = item.progress;
                                                record.State = item.state;


                                                //在请求接口时，webserver可能会请求失败，但只能通过接口返回的状态来刷新记录
                                                //所以刷新记录时大小数据可能会空，这里这里加直接请求接口获取大小的逻辑
                                                if (record.Progress == 100 && record.Step == 30)
                                                {
                                                    // The version read here is what later lets
                                                    // ClickRecordItemCommandImpl open the record; a null
                                                    // version is stored as 0.
                                                    Task.Run(async () =>
                                                    {
                                                        var translateInfo = await VideoTranslateServer.GetVideoTranslateResult(record.TaskId, ApiToen);

                                                        if (translateInfo != null)
                                                        {
                                                            System.Windows.Application.Current.Dispatcher.Invoke(() =>
                                                            {
                                                                record.Version = translateInfo.version ?? 0;
                                                            });
                                                        }
                                                    });
                                                }
                                            }
                                        });
                                    });
                                }
                            }
                            // The wait also runs after the last record finishes, so the loop ends
                            // after one more interval.
                            await Task.Delay(3000);
                        } while (count > 0 && HistoryPageVisbility != Visibility.Collapsed);
                        // Clearing the guard on normal exit lets a later call start a new loop.
                        isRefreshRecordsProgress = false;
                    }
                    catch (Exception ex)
                    {
                        if (ex is WebServerException wex)
                        {
                            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                            log.Error("GetTranslateProgressTaskResult error", ex);
                        }

                    }
                });
        }


        /// <summary>
        /// Returns null for an empty response or any exception; only web-server exceptions are
        /// reported to statistics and logged.
        /// </summary>
        public async Task<TranslateRecordDataPara> GetTranslateRecords(int page = 1, string fileText = "")
        {
            try
            {
                var records = await VideoTranslateServer.GetTranslateRecords(ApiToen, page, fileText);
                if (records != null)
                {
                    return records;
                }
                return null;
            }
            catch (Exception ex)
            {
                if (ex is WebServerException wex)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    log.Error("GetTranslateRecords error", ex);
                }
                return null;
            }
        }

        /// <summary>
        /// Falls back to 1 on any exception, which DeleteRecordCommandImpl treats as having no
        /// associated records.
        /// </summary>
        public async Task<int> GetRecordAssociation(string taskID)
        {
            try
            {
                var count = await VideoTranslateServer.GetRecordAssociationResult(taskID, ApiToen);
                return count;

            }
            catch (Exception ex)
            {
                if (ex is WebServerException wex)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    log.Error("UpdateVoiceToServer error", ex);
                }
                return 1;
            }
        }

        /// <summary>
        /// 权益是否足够
        /// </summary>
        /// <param name="seconds"></param>
        /// <param name="price">每次消耗的点数</param>
        /// <returns></returns>
        public async Task<bool> EquityLimit(int price, double seconds = 0)
        {
            // Offers the login window if needed; a user who is still not logged in gets false, and
            // a logged-in user's account info is refreshed before the check.
            if (!VipInfo.IsLogin)
            {
                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLoginWindow(false, false, false);
            }

            if (VipInfo.IsLogin)
            {
                await VipInfo.RefreshActiveInfo();
            }
            else
            {
                return false;
            }

            // Permanent and bonus points are summed; missing account or points data counts as 0,
            // so any positive duration is refused, while a duration of 0 always passes.
            int reccloudPoints = (VipInfo.RecCloudAccountInfo != null && VipInfo.RecCloudAccountInfo.Points != null) ?
                                                    VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus : 0;

            // The integer division truncates before scaling: 20 points at price 6 gives 20 / 6 =
            // 3, so up to 180 seconds pass and a 200 second task is refused.
            double maxSeconds = reccloudPoints / price * 60;
            if (maxSeconds >= seconds)
            {
                return true;
            }
            else
            {
                string convertTip = "";
                var closeType = 0;
                string cancelBtnName = "";


                convertTip = LangEx.Get("PointsLack2Tip");
                // The estimate rounds up to whole minutes: 200 seconds gives ceil(3.33) = 4
                // minutes, times price 6 = 24 points.
                convertTip += "\n\n" + string.Format(LangEx.Get("EstimatedDeduction"), Math.Ceiling(seconds / 60) * price);
                convertTip += "\n" + string.Format(LangEx.Get("Remaining2Points"), reccloudPoints) + '\n';
                cancelBtnName = LangEx.Get("Cancel");
                // Buy sets closeType to 1 and returns the purchase call's result as the callback
                // value; Cancel sets 2.
                MessageDialogHelper.ShowCancel("", convertTip, LangEx.Get("Buy"), cancelBtnName, () =>
                {
                    closeType = 1;
                    return VipInfo.DoPurchase("AI");
                }, () =>
                {
                    closeType = 2;
                    return true;
                });

                // Every branch returns false, so the caller must run the check again after a
                // purchase; case 1 only refreshes account info first.
                switch (closeType)
                {
                    case 1:
                        await VipInfo.RefreshActiveInfo();
                        return false;
                    case 2:
                        return false;
                    default:
                        return false;
                }
            }
        }

        /// <summary>
        /// When the filter becomes blank the first page reloads at once; non-blank text waits for
        /// SearchCommand.
        /// </summary>
        public override async void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);


            switch (propertyName)
            {
                case nameof(RecordFilterText):
                    if (string.IsNullOrWhiteSpace(RecordFilterText))
                    {
                        LoadTranslateRecords(true);
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Resets the paging cursor and the poll guard, clears the filter and the list, collapses
        /// history, and recomputes the selection count, which is 0 on the empty list.
        /// </summary>
        public void SetDefault()
        {
            isLoading = false;
            hasMore = true;
            isRefreshRecordsProgress = false;
            RecordFilterText = "";
            this.TranslateRecords.Clear();
            this.HistoryPageVisbility = Visibility.Collapsed;
           this.RecordSelectedCount = TranslateRecords.Count(o => o.IsSelected);
        }

        public override bool NeedCancel
        {
            get
            {
                // True when either child has work to cancel; a null child counts as false.
                return (VideoTranslateVM?.NeedCancel == true) || (TextTranslateVM?.NeedCancel == true);
            }
        }

        public override void SwitchCancel()
        {
            // Clears the history list, then cancels only the children that report NeedCancel.
            this.TranslateRecords.Clear();
            if (VideoTranslateVM.NeedCancel)
            {
                VideoTranslateVM.SwitchCancel();
            }
            if (TextTranslateVM.NeedCancel)
            {
                TextTranslateVM.SwitchCancel();
            }
        }

        /// <summary>
        /// Shows the function-select screen and resets all history state.
        /// </summary>
        public override void EnterIntoFunction()
        {
            this.ShowFunctionSelect = true;
            this.SetDefault();
        }

    }
}
