/*
 * Runs the chat-with-video workflow: it imports a video, checks its length, audio and the
 * account's points, uploads it, asks ChatVideoProcess to analyse it, and keeps the list of past
 * conversations. CurrentChatVideoDetail is the shared hub. Assigning it decides whether a finished
 * analysis is shown (subtitles, suggested questions) or the server is asked for the item's status.
 * Each server request subscribes ChatVideoProcess_ProgressCallBack through
 * InitializeChatVideoDetail and unsubscribes it in a finally block. Progress, error and empty-data
 * states are written onto the current detail. Passport login events clear the data on logout, or
 * refresh the token and reload on login.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Models.ChatVideoModel;
using Zenvitor.LightEditorPro.Pages;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.Media.Editing.Model;
using Zenvitor.UI.Prompts;
using RecCloud.CustomControl;
using RecCloud.CustomControl.Dialogs;
using RecCloud.WebServer;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Model;
using RecCloud.WebServer.Model.ChatVideo;
using ResultStatue = Zenvitor.CommUtilities.Services.RecCloud.ResultStatue;
using log4net;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Threading.Tasks;
using GalaSoft.MvvmLight.Command;

namespace Zenvitor.LightEditorPro.ViewModels.Operate.ChatVideoViewModels
{
    /// <summary>
    /// View model behind the chat-with-video page. It extends VideoOperateViewModel and uses that
    /// base's upload state (fileLoad, StatueCode, uniqid, Title, HasSource) together with its own
    /// ChatVideoProcess client.
    /// </summary>
    class ChatVideoViewModel : VideoOperateViewModel
    {
        /// <summary>
        /// Constant overrides read by the base class: this view model reports true for CheckLogin
        /// and false for DoCheckHash.
        /// </summary>
        public override bool CheckLogin
        {
            get { return true; }
        }

        public override bool DoCheckHash
        {
            get
            {
                return false;
            }
        }

        private static ILog log = LogManager.GetLogger(typeof(ChatVideoViewModel));
        /// <summary>
        /// Server client for conversation data. It is created with this view model's Id and the
        /// current API token, and RefreshApiToken hands it a new token after a login.
        /// </summary>
        protected ChatVideoProcess ChatVideoProcess;
        /// <summary>
        /// Seconds allowed by PointsLimit for the file being imported; zero or less stops the
        /// import.
        /// </summary>
        private double allowedSeconds;
        public double ConvertCutDuration { get; set; } = 0;
        private static long chatVideoConvertlimitTimes;
        private double fileDuration = 0;
        private string freeConvertTip;
        private bool showFreeConvertTip = false;
        private string freeConvertTip2;
        private string mediaSource;
        private TrackItem sourceItem;
        /// <summary>
        /// Past conversations shown in the side list, rebuilt by LoadAllChatVideoDatas or cleared
        /// in place by ResetData.
        /// </summary>
        private ObservableCollection<ChatVideoDetail> chatVideoDatas;
        /// <summary>
        /// Starts as a blank detail whose ChatVideoItemDetail is null, so bindings have an object
        /// before anything is selected. Later it can be set to null, for example after a delete or
        /// a cancel.
        /// </summary>
        private ChatVideoDetail currentChatVideoDetail = new ChatVideoDetail(null);
        /// <summary>
        /// Last progress value from ChatVideoProcess; 100 is the value that unlocks the chat text
        /// box.
        /// </summary>
        private int conversionPogress;
        private bool isExpand = true;
        /// <summary>
        /// Every non-blank question gathered from the current item's meta entries; RandomQuestions
        /// shows up to three of them.
        /// </summary>
        private ObservableCollection<string> questions = new ObservableCollection<string>();
        private ObservableCollection<string> randomQuestions = new ObservableCollection<string>();
        private string hotIssueSeletedItem;
        /// <summary>
        /// Shared generator used to give each question a random sort key when picking the three to
        /// show.
        /// </summary>
        private Random random = new Random();
        private RelayCommand<string> hotIssueCommand = null;
        private RelayCommand errorRetryCommand = null;
        private RelayCommand hotIssueRandomCommand = null;
        private RelayCommand<PositionChangedEventArgs> positionChangedCommand = null;
        private RelayCommand<ChatVideoDetail> deleteItemCommand = null;
        private RelayCommand<ChatVideoDetail> itemUpdateCommand = null;
        private RelayCommand<string> addCommand = null;
        /// <summary>
        /// The constructor sets the tip texts, creates the server client with the passport token
        /// and subscribes to login changes. It also starts loading the conversation list without
        /// awaiting it, so the list arrives after construction returns.
        /// </summary>
        public ChatVideoViewModel()
        {
            FreeConvertTip2 = LangEx.Get("EuityChatVideoTip");
            ShowFreeConvertTip = false;
            FreeConvertTip = string.Empty;
            Id = "chatvideo";
            ChatVideoProcess = new ChatVideoProcess(Id, Passport.Instance.ApiToken);
            Passport.Instance.OnPassportLoginedStatusChanged += Instance_OnPassportLoginedStatusChangedAsync;
            LoadAllChatVideoDatas();
        }
        /// <summary>
        /// Handles the passport login-state event. On logout it drops the source and clears the
        /// list. On login it waits half a second, then passes the new token to ChatVideoProcess
        /// before reloading, so the reload runs with the new token.
        /// </summary>
        private async void Instance_OnPassportLoginedStatusChangedAsync(Passport sender, System.EventArgs e)
        {
            if (!sender.IsLogin)
            {
                this.HasSource = false;
                ResetData();
            }
            else
            {
                await Task.Delay(500);
                RefreshApiToken();
                LoadAllChatVideoDatas();
            }
        }


        /// <summary>
        /// Pushes the passport's current API token into ChatVideoProcess; requests made before this
        /// call keep using the old token.
        /// </summary>
        public void RefreshApiToken()
        {
            ChatVideoProcess.RefreshToken(Passport.Instance.ApiToken);
        }


        public string FreeConvertTip
        {
            get
            {
                return freeConvertTip;
            }
            set
            {
                Set(ref freeConvertTip, value);
            }
        }

        public bool ShowFreeConvertTip
        {
            get
            {
                return showFreeConvertTip;
            }
            set
            {
                Set(ref showFreeConvertTip, value);
            }
        }

        public string FreeConvertTip2
        {
            get
            {
                return freeConvertTip2;
            }
            set
            {
                Set(ref freeConvertTip2, value);
            }
        }

        public string MediaSource
        {
            get { return mediaSource; }
            set { Set(ref mediaSource, value); }
        }

        public Zenvitor.Media.Editing.Model.TrackItem SourceItem
        {
            get { return sourceItem; }
            set { Set(ref sourceItem, value); }
        }

        public ObservableCollection<ChatVideoDetail> ChatVideoDatas
        {
            get { return chatVideoDatas; }
            set { Set(ref chatVideoDatas, value); }
        }

        /// <summary>
        /// Selecting a conversation runs this setter. Set runs first, so the later reads of
        /// this.CurrentChatVideoDetail see the new value. Null, or a detail without an item, only
        /// clears HasSource.
        /// </summary>
        public ChatVideoDetail CurrentChatVideoDetail
        {
            get { return currentChatVideoDetail; }
            set
            {
                Set(ref currentChatVideoDetail, value);
                if (value == null || value.ChatVideoItemDetail == null)
                {
                    HasSource = false;
                }
                else
                {
                    // The subtitle line from the previously shown item is cleared before the new
                    // item is examined.
                    this.CurrentChatVideoDetail.SubtitlesText = string.Empty;
                    this.CurrentChatVideoDetail.SubtitlesVisibility = System.Windows.Visibility.Collapsed;
                    // An item counts as analysed when its first meta entry has non-empty
                    // polishing_text. For example, a meta_list whose first entry has text takes
                    // this branch, while an empty meta_list, or a first entry with empty text,
                    // goes to the status query below.
                    if (value.ChatVideoItemDetail != null && value.ChatVideoItemDetail.meta_list != null && value.ChatVideoItemDetail.meta_list.Count > 0 && !string.IsNullOrEmpty(value.ChatVideoItemDetail.meta_list[0].polishing_text))
                    {
                        HasSource = true;
                        value.IsDataNull = false;
                        // The analysed item loads its messages, fills the question lists and shows
                        // the subtitle that matches time 0.
                        value.LoadMeaasge();
                        this.UpdateQuestions(value);
                        this.UpdateCurrentSubtitleText(0);
                    }
                    else
                    {
                        // The item is still unanalysed or failed. Hot issues are hidden and, when
                        // there is a conversation id, the server is asked for its state. That call
                        // is not awaited, so the setter returns before the answer arrives.
                        CurrentChatVideoDetail.IsHotIssueVisible = false;
                        if (!string.IsNullOrEmpty(value?.ChatVideoItemDetail?.conversation_id))
                        {
                            GetQueryStatusResult(value.ChatVideoItemDetail.conversation_id);
                        }
                        HasSource = true;
                        // The chat box stays disabled until the progress callback reports 100.
                        value.IsEnabledChatTextBox = false;
                    }
                }
            }
        }

        public int ConversionPogress
        {
            get { return conversionPogress; }
            set { Set(ref conversionPogress, value); }
        }

        public bool IsExpand
        {
            get { return isExpand; }
            set { Set(ref isExpand, value); }
        }

        public ObservableCollection<string> Questions
        {
            get { return questions; }
            set { Set(ref questions, value); }
        }

        public ObservableCollection<string> RandomQuestions
        {
            get { return randomQuestions; }
            set { Set(ref randomQuestions, value); }
        }

        public string HotIssueSeletedItem
        {
            get { return hotIssueSeletedItem; }
            set { Set(ref hotIssueSeletedItem, value); }
        }

        /// <summary>
        /// Puts the clicked suggested question into the chat input. The text is cleared first when
        /// not empty, then the suggestion panel is hidden and the text is set.
        /// </summary>
        public RelayCommand<string> HotIssueCommand
        {
            get
            {
                return hotIssueCommand ?? new RelayCommand<string>(
                                    item =>
                                    {
                                        if (!string.IsNullOrEmpty(CurrentChatVideoDetail.UserText))
                                        {
                                            CurrentChatVideoDetail.UserText = "";
                                        }
                                        CurrentChatVideoDetail.IsHotIssueVisible = false;
                                        CurrentChatVideoDetail.UserText = item;
                                    });
            }
        }

        /// <summary>
        /// The import pipeline: the base import runs, then the list reload starts, then come the
        /// checks (non-empty list, at most two hours, has audio, enough points), the upload, and
        /// finally the analysis request. Only the first item of the list is used. Every early exit
        /// returns without starting an analysis, and any exception is logged and rethrown to the
        /// caller.
        /// </summary>
        public override async Task ImportFile(List<TrackItem> videoItems)
        {
            await base.ImportFile(videoItems);
            try
            {
                this.isCancel = false;
                // LoadAllChatVideoDatas is started here without awaiting, so the import goes on
                // while the list refreshes.
                LoadAllChatVideoDatas();

                log.Info("ChatVideo file import");
                if (videoItems == null || !videoItems.Any())
                {
                    log.Info("ChatVideo item list is empty");
                    return;
                }

                TrackItem firstItem = videoItems.First();
                // Clip_duration is divided by 1000 twice to give seconds. For example, 90,000,000
                // becomes 90 s, and 7,500,000,000 becomes 7500 s, which is over the 7200 s
                // (two-hour) limit.
                double fileDuration = (firstItem.InnerClipTime.Clip_duration * 1.0 / 1000 / 1000);
                if (fileDuration > 7200)
                {
                    log.Warn("File duration exceeds 2 hours.");
                    HandleDurationExceeded();
                    return;
                }

                if (firstItem.Task.AudioCount == 0)
                {
                    log.Warn("No audio found in the video item.");
                    HandleNoAudio();
                    return;
                }

                // PointsLimit returns 0 when the account lacks points, after it has already shown
                // the purchase prompt, so this path just returns.
                allowedSeconds = await PointsLimit(fileDuration);
                if (allowedSeconds <= 0)
                {
                    log.Warn("Allowed seconds is zero or negative.");
                    return;
                }

                InitializeFileData(firstItem);
                await InitUploadFile(firstItem.FileName);

                // StatueCode is compared as an int with -14. On that value the loading dialog is
                // closed and UploadFailed reports the failure with the account info, and no
                // analysis is started.
                if ((int)StatueCode == -14)
                {
                    log.Error("File upload failed.");
                    fileLoad.Close();
                    UploadFailed(ReturnState, VipInfo.RecCloudAccountInfo);
                    return;
                }

                // For this ResultStatue value the view is given a fresh blank detail before
                // analysis begins.
                if (StatueCode == ResultStatue.其他原因)
                {
                    log.Info("File upload completed successfully.");
                    CurrentChatVideoDetail = new ChatVideoDetail(null);
                }

                fileLoad.Close();
                // The analysis request uses the base's uniqid and the Title set by
                // InitializeFileData.
                await HandleProcessResult(uniqid.ToString(), Title.ToString());
            }
            catch (Exception ex)
            {
                log.Error("An error occurred during chat video processing: " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Asks the server for the state of an existing conversation and maps its status to an
        /// error or empty-data message. The progress subscription made by InitializeChatVideoDetail
        /// is always undone in the finally block. Errors are logged and not rethrown, because the
        /// setter that calls this does not await it.
        /// </summary>
        private async Task GetQueryStatusResult(string taskId)
        {
            try
            {
                InitializeChatVideoDetail();
                var result = await ChatVideoProcess.GetConversationDataTask(taskId);
                // The response's result object is serialised back to text and parsed again as
                // ApiResponse, so that its status field can be read.
                ApiResponse resultData = Newtonsoft.Json.JsonConvert.DeserializeObject<ApiResponse>(result.result.ToString());
                HandleApiResponseStatus(resultData);
            }
            catch (Exception e)
            {
                log.Error("GetQueryStatusResult Error：" + e.Message);
            }
            finally
            {
                ChatVideoProcess.ProgressCallBack -= ChatVideoProcess_ProgressCallBack;
                CurrentChatVideoDetail.IsProgressVisibility = Visibility.Collapsed;
            }
        }
        /// <summary>
        /// Starts server analysis of an uploaded file with the progress display active. Both
        /// outcomes reload the list and select its first entry. If the list is null or empty, the
        /// current detail is kept, and if that is null too a blank one is used. Assigning the
        /// property runs the setter's selection logic.
        /// </summary>
        private async Task HandleProcessResult(string id, string title)
        {
            try
            {
                HasSource = true;
                InitializeChatVideoDetail();
                var processResult = await ChatVideoProcess.ProcessConversationTask(id, title);
                // State 1 is the success path. Hot issues are shown, not yet enabled, unless the
                // item is flagged ISStreamBack.
                if (processResult.state == 1)
                {
                    await LoadAllChatVideoDatas();
                    CurrentChatVideoDetail = this.ChatVideoDatas?.FirstOrDefault() ?? CurrentChatVideoDetail ?? new ChatVideoDetail(null);
                    if (!CurrentChatVideoDetail.ISStreamBack)
                    {
                        DisplayHotIssue();
                    }
                }
                else
                {
                    await LoadAllChatVideoDatas();
                    CurrentChatVideoDetail = this.ChatVideoDatas?.FirstOrDefault() ?? CurrentChatVideoDetail ?? new ChatVideoDetail(null);
                    // Any other state is mapped to a user message by the status found in the
                    // result payload.
                    ApiResponse resultData = Newtonsoft.Json.JsonConvert.DeserializeObject<ApiResponse>(processResult.result.ToString());
                    HandleApiResponseStatus(resultData);
                }
            }
            catch (Exception e)
            {
                // WebServerException code 19406 gets the same message as the DataIsNull status,
                // without a retry button. Every other exception shows the analysis-failed message
                // with retry.
                if (e is WebServerException && ((WebServerException)e).Code == 19406)
                {
                    SetDataNullState(LangEx.Get("DataIsNull"), Visibility.Collapsed);
                }
                else
                {
                    SetDataNullState(LangEx.Get("AnalysisFailedTip"), Visibility.Visible);
                }

                log.Error("HandleProcessResult Error：" + e.Message);
            }
            finally
            {
                // The unsubscribe matches the += in InitializeChatVideoDetail. Without it, every
                // request would add one more progress handler.
                ChatVideoProcess.ProgressCallBack -= ChatVideoProcess_ProgressCallBack;
                CurrentChatVideoDetail.IsProgressVisibility = Visibility.Collapsed;
            }
        }

        private void DisplayHotIssue()
        {
            CurrentChatVideoDetail.IsHotIssueVisible = true;
            CurrentChatVideoDetail.HotIssueIsEnabled = false;
        }


        /// <summary>
        /// Prepares the current detail for a server request: it clears the limit tip, shows the
        /// progress bar, hides hot issues and subscribes the progress handler. Callers must remove
        /// the handler again in a finally block.
        /// </summary>
        private void InitializeChatVideoDetail()
        {
            CurrentChatVideoDetail.LimitedTip = "";
            CurrentChatVideoDetail.IsProgressVisibility = Visibility.Visible;
            CurrentChatVideoDetail.IsHotIssueVisible = false;
            ChatVideoProcess.ProgressCallBack += ChatVideoProcess_ProgressCallBack;
        }

        /// <summary>
        /// DataIsNull shows its message without a retry button. AnalysisFailed and any other status
        /// show the analysis-failed message with retry, and unknown statuses are also logged.
        /// </summary>
        private void HandleApiResponseStatus(ApiResponse resultData)
        {
            switch (resultData.status)
            {
                case (int)RetCode.DataIsNull:
                    SetDataNullState(LangEx.Get("DataIsNull"), Visibility.Collapsed);
                    break;
                case (int)RetCode.AnalysisFailed:
                    SetDataNullState(LangEx.Get("AnalysisFailedTip"), Visibility.Visible);
                    break;
                default:
                    SetDataNullState(LangEx.Get("AnalysisFailedTip"), Visibility.Visible);
                    log.Info("未知状态：" + resultData.status);
                    break;
            }
        }

        /// <summary>
        /// Puts the current detail into the error or empty state: the chat box is disabled, the
        /// data is marked null, the message is shown and retry is shown or hidden.
        /// </summary>
        private void SetDataNullState(string message, Visibility retryVisibility)
        {
            CurrentChatVideoDetail.ErrorRetryVisibility = retryVisibility;
            CurrentChatVideoDetail.IsEnabledChatTextBox = false;
            CurrentChatVideoDetail.IsDataNull = true;
            CurrentChatVideoDetail.DataNullText = message;
        }

        /// <summary>
        /// Called by ChatVideoProcess while work runs. The chat box is enabled only at exactly 100,
        /// so at 99 it stays disabled.
        /// </summary>
        private void ChatVideoProcess_ProgressCallBack(int progress)
        {
            ConversionPogress = progress;
            CurrentChatVideoDetail.IsEnabledChatTextBox = ConversionPogress == 100;
        }

        /// <summary>
        /// Closes the loading dialog and shows the import failure text formatted with 2, the limit
        /// in hours.
        /// </summary>
        private void HandleDurationExceeded()
        {
            fileLoad.Close();
            ConvertFailDialog.ShowDialog(
                string.Format(LangEx.Get("ImportFail2Tip"), 2),
                "",
                LangEx.Get("OK"),
                false);
        }

        private void HandleNoAudio()
        {
            fileLoad.Close();
            ConvertFailDialog.ShowDialog(
                LangEx.Get("ImportNotAudioFailTip"),
                "",
                LangEx.Get("OK"),
                false);
        }

        /// <summary>
        /// Copies path, source item and a title into the view model. The title is the file name
        /// without extension, so "C:\v\talk.mp4" gives "talk".
        /// </summary>
        private void InitializeFileData(TrackItem firstItem)
        {
            FilePath = firstItem.DescriptionBase.FullPath;
            SourceItem = firstItem;
            Title = Path.GetFileNameWithoutExtension(FilePath);
        }

        /// <summary>
        /// Flattens the questions of every meta entry, skipping null lists and blank strings. It
        /// then shuffles them by a random key and keeps at most three, so two questions give only
        /// two. The caller makes sure meta_list is not null before calling.
        /// </summary>
        private void UpdateQuestions(ChatVideoDetail detail)
        {
            if (detail == null)
                return;

            var allQuestions = detail.ChatVideoItemDetail.meta_list.Where(meta => meta.questions != null)
                                            .SelectMany(meta => meta.questions)
                                            .Where(question => !string.IsNullOrWhiteSpace(question))
                                            .ToList();

            Questions = new ObservableCollection<string>(allQuestions);
            RandomQuestions = new ObservableCollection<string>(Questions.OrderBy(x => random.Next()).Take(3));
        }
        /// <summary>
        /// Replaces the list with one ChatVideoDetail per server item and expands it. A null result
        /// leaves the old collection in place and collapses the list.
        /// </summary>
        private async Task LoadAllChatVideoDatas()
        {
            var result = await ChatVideoProcess.GetAllDatas();
            if (result != null)
            {
                ChatVideoDatas = new ObservableCollection<ChatVideoDetail>(result.Select(item => new ChatVideoDetail(item)));
                this.IsExpand = true;
            }
            else
            {
                this.IsExpand = false;
            }
        }

        /// <summary>
        /// Shows the first subtitle whose range holds the time, with start inclusive and end
        /// exclusive. With start 1000 and end 3000, the line matches at 1000 and 2999 but not at
        /// 3000. Visibility changes only when the detail's IsSubtitlesVisibility is on. Without a
        /// match the line is collapsed, but the old text remains.
        /// </summary>
        public void UpdateCurrentSubtitleText(int currentTimeMilliseconds)
        {
            bool foundMatch = false;
            var currentSubtitles = this.CurrentChatVideoDetail?.Subtitles;
            if (currentSubtitles != null)
            {
                foreach (var subtitle in currentSubtitles)
                {
                    if (currentTimeMilliseconds >= subtitle.start && currentTimeMilliseconds < subtitle.end)
                    {
                        this.CurrentChatVideoDetail.SubtitlesText = subtitle.text;
                        foundMatch = true;
                        break;
                    }
                }
            }
            if (this.CurrentChatVideoDetail != null && this.CurrentChatVideoDetail.IsSubtitlesVisibility)
            {
                this.CurrentChatVideoDetail.SubtitlesVisibility = foundMatch ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
            }
        }

        public RelayCommand ErrorRetryCommand
        {
            get
            {
                // A retry runs the full analysis again, using the stored uniqid and title of the
                // current item, or those of the last upload when it has no item.
                return errorRetryCommand ?? new RelayCommand(
                                    async () =>
                                    {
                                        var itemDetail = this.CurrentChatVideoDetail?.ChatVideoItemDetail;
                                        await HandleProcessResult(itemDetail != null ? itemDetail.uniqid : Convert.ToString(uniqid), itemDetail != null ? itemDetail.title : Convert.ToString(Title));
                                    });
            }
        }

        /// <summary>
        /// Reshuffles up to three suggestions. It refills the existing RandomQuestions collection
        /// rather than replacing it, so the bound view keeps the same collection instance.
        /// </summary>
        public RelayCommand HotIssueRandomCommand
        {
            get
            {
                return hotIssueRandomCommand ?? (hotIssueRandomCommand = new RelayCommand(
                                    () =>
                                    {
                                        List<string> randomQuestions = Questions.OrderBy(x => random.Next()).Take(3).ToList();
                                        RandomQuestions.Clear();
                                        foreach (var item in randomQuestions)
                                        {
                                            RandomQuestions.Add(item);
                                        }
                                    }));
            }
        }

        /// <summary>
        /// Player position updates drive the subtitle line. The position is cast to int and passed
        /// on as milliseconds.
        /// </summary>
        public RelayCommand<PositionChangedEventArgs> PositionChangedCommand
        {
            get
            {
                return positionChangedCommand ?? new RelayCommand<PositionChangedEventArgs>(
                                  args =>
                                  {
                                      UpdateCurrentSubtitleText((int)args.Position);
                                  });
            }
        }

        /// <summary>
        /// Asks for confirmation with a check box. The dialog's Item1 means confirmed and Item2 is
        /// the check box state, which chooses delete type 2 (checked) or 1 (unchecked).
        /// </summary>
        public RelayCommand<ChatVideoDetail> DeleteItemCommand
        {
            get
            {
                return deleteItemCommand ?? new RelayCommand<ChatVideoDetail>(
                                async item =>
                                {
                                    string message = LangEx.Get("DeleteRecordTip") + "\n" + LangEx.Get("DeleteRecordTip2") + "\n";
                                    string message2 = LangEx.Get("DeleteRecordTip3") + "\n";
                                    var result = MessageDialogHelper.ShowCancelWithCheck(
                                        LangEx.Get("Tips"),
                                        message,
                                        LangEx.Get("OnlyDelCurrent"),
                                        null,
                                        null,
                                        550,
                                        AppSettings.IsChatVideoDelChecked);

                                    if (result.Item1)
                                    {
                                        try
                                        {
                                            int type = result.Item2 ? 2 : 1;
                                            bool isItemsuccess = await ChatVideoProcess.DeleteItem(item.ChatVideoItemDetail.conversation_id, type);
                                            if (isItemsuccess)
                                            {
                                                // Type 1 removes only this entry from the local
                                                // list, while type 2 reloads the whole list from the
                                                // server. Both then clear the source and the
                                                // selection.
                                                if (type == 1)
                                                {
                                                    ChatVideoDatas.Remove(item);
                                                }
                                                else
                                                {
                                                    await LoadAllChatVideoDatas();
                                                }
                                                this.HasSource = false;
                                                CurrentChatVideoDetail = null;
                                            }
                                        }
                                        catch (Exception e)
                                        {
                                            // A WebServerException is sent to statistics with its
                                            // Data and logged. Other exceptions end the command
                                            // without any change.
                                            if (e is WebServerException)
                                            {
                                                BehaviorStatistics.RealTimeSetDataNew(e.Data);
                                                log.Error("delete item error", e);
                                            }
                                        }
                                    }
                                    // The check box state is saved even when the dialog was
                                    // cancelled, so the next dialog opens with it.
                                    AppSettings.IsChatVideoDelChecked = result.Item2;
                                });
            }
        }

        /// <summary>
        /// Commits an edited title. A non-empty title is sent to the server and becomes lastTitle,
        /// whatever the server answers. An empty title reverts to lastTitle.
        /// </summary>
        public RelayCommand<ChatVideoDetail> ItemUpdateCommand
        {
            get
            {
                return itemUpdateCommand ?? new RelayCommand<ChatVideoDetail>(
                                 async item =>
                                 {
                                     if (item != null)
                                     {
                                         if (!string.IsNullOrEmpty(item.ChatVideoItemDetail.title))
                                         {
                                             bool updateData = await ChatVideoProcess.UpdateTitle(item.ChatVideoItemDetail.conversation_id, item.ChatVideoItemDetail.title);
                                             item.ChatVideoItemDetail.lastTitle = item.ChatVideoItemDetail.title;
                                         }
                                         else
                                         {
                                             item.ChatVideoItemDetail.title = item.ChatVideoItemDetail.lastTitle;
                                         }
                                     }
                                 });
            }

        }

        /// <summary>
        /// Starts a new conversation. While progress is visible it shows the RetryWarning message
        /// instead. Otherwise the selection is set to null, which runs the setter's HasSource=false
        /// branch, and then to a fresh blank detail.
        /// </summary>
        public RelayCommand<string> AddCommand
        {
            get
            {
                return addCommand ?? new RelayCommand<string>(
                             args =>
                             {
                                 if (CurrentChatVideoDetail != null)
                                 {
                                     if (CurrentChatVideoDetail.IsProgressVisibility == Visibility.Visible)
                                     {
                                         CurrentChatVideoDetail.MaxSelectionLimitedCommandImp(CommUtilities.Native.Lang.Get("RetryWarning"));
                                     }
                                     else
                                     {
                                         CurrentChatVideoDetail = null;
                                         CurrentChatVideoDetail = new ChatVideoDetail(null);
                                     }
                                 }
                             });
            }
        }

        /// <summary>
        /// Each point covers 60 seconds, and Permanent plus Bonus points are added. Accounts that
        /// are not logged in get the full duration back unchecked. For example, 5+3 points allow
        /// 480 s, so a 500 s file is refused with an estimated deduction of ceil(500/60)=9 points.
        /// </summary>
        public async Task<double> PointsLimit(double seconds)
        {
            double allowedSeconds = seconds;
            if (VipInfo.IsLogin)
            {
                int reccloudPoints = 0;
                if (VipInfo.RecCloudAccountInfo != null && VipInfo.RecCloudAccountInfo.Points != null)
                {
                    reccloudPoints = VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus;
                }
                else
                {
                    reccloudPoints = 0;
                }

                int limitTimes = reccloudPoints * 60;

                if (seconds > limitTimes)
                {
                    fileLoad.CloseDialog();
                    string convertTip = LangEx.Get("PointsLack2Tip");
                    var estimatedDeduction = Math.Ceiling((double)seconds / 60 / 1);
                    convertTip += "\n\n" + string.Format(LangEx.Get("EstimatedDeduction"), estimatedDeduction);
                    convertTip += "\n" + string.Format(LangEx.Get("Remaining2Points"), reccloudPoints) + "\n";
                    int closeType = 0;
                    // The dialog is expected to block until closed. closeType records which button
                    // ran: Buy starts a purchase, and Cancel leaves closeType at 0.
                    MessageDialogHelper.ShowCancel(
                        LangEx.Get("Tips"),
                        convertTip,
                        LangEx.Get("Buy"),
                        LangEx.Get("Cancel"),
                        () =>
                        {
                            closeType = 1;
                            var result = VipInfo.DoPurchase("AI");
                            return result;
                        },
                        () =>
                        {
                            closeType = 0;
                            return true;
                        }
                        );
                    // After a purchase the account info is refreshed, but 0 is still returned, so
                    // this import stops either way and must be started again.
                    switch (closeType)
                    {
                        case 1:
                            await VipInfo.RefreshActiveInfo();
                            return 0;
                    }
                    return 0;
                }

            }

            return allowedSeconds;
        }

        /// <summary>
        /// Cancelling also clears the selection, and through the setter that resets HasSource.
        /// </summary>
        public override void SwitchCancel()
        {
            base.SwitchCancel();

            CurrentChatVideoDetail = null;
        }

        /// <summary>
        /// Used on logout: it empties the existing list in place and collapses it, and does nothing
        /// when no list was loaded.
        /// </summary>
        private void ResetData()
        {
            if (ChatVideoDatas != null)
            {
                ChatVideoDatas.Clear();
                this.IsExpand = false;    
            }
        }

    }


}
