/*
 * Backs a chat view about one video. It holds the selected video item and parses its subtitle
 * JSON, and it drives a list of UIMessage entries. A send runs from MessageEnterSendCommand
 * through SendMessageAsync, which checks points and VIP status, then SendChatMessage. Streamed
 * characters reach the message's Answer through chatVideoProcess.OnCharacterReceived, and the
 * final result then replaces them. A retry uses its own chain: PrepareUIForChatRequest,
 * SendChatRequestAsync, ProcessChatResponse, then ResetUIStateAfterChat. ISStreamBack,
 * ChatDialogueGrid and HotIssueIsEnabled act as shared busy flags that are set when a request
 * starts and restored in finally blocks.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using log4net;
using Newtonsoft.Json;
using RecCloud.CustomControl;
using RecCloud.WebServer;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Model.ChatVideo;

using Clipboard = System.Windows.Clipboard;
using Application = System.Windows.Application;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.ViewModels;

namespace Zenvitor.LightEditorPro.Models.ChatVideoModel
{
    class ChatVideoDetail : ObservableObject
    {
        static log4net.ILog log = LogManager.GetLogger(typeof(ChatVideoDetail));
        /// <summary>
        /// Shared by send, retry, delete and history loading; its single OnCharacterReceived
        /// callback is replaced before each request so streamed text lands in the message currently
        /// being answered.
        /// </summary>
        ChatVideoProcess chatVideoProcess;
        private ChatVideoItem chatVideoItemDetail;
        
        /// <summary>
        /// Filled once in the constructor from the app language setting and passed with every chat
        /// request.
        /// </summary>
        string currentLanguage = "";
        private string subtitlesText;
        private Visibility subtitlesVisibility = Visibility.Collapsed;
        /// <summary>
        /// Starts true while subtitlesVisibility starts Collapsed; the two are brought in line only
        /// when IsSubtitlesVisibility is assigned.
        /// </summary>
        private bool isSubtitlesVisibility = true;
        /// <summary>
        /// 是否是润色
        /// </summary>
        private bool isSelectPolish = true;
        private string userText;

        private ObservableCollection<UIMessage> messagesList = new ObservableCollection<UIMessage>();

        /// <summary>
        /// True while a reply is being streamed; MessageEnterSendCommand refuses new sends and
        /// IsHotIssueVisible will not re-enable hot questions while it is set.
        /// </summary>
        private bool iSStreamBack = false;
        private Visibility chatDialogueGrid = Visibility.Visible;


        #region 热门提问
        /// <summary>
        /// Transient tip text; MaxSelectionLimitedCommandImp clears it after two seconds.
        /// </summary>
        string limitedTip = "";

        private ObservableCollection<JsonParsingData> subtitles = new ObservableCollection<JsonParsingData>();
        private JsonParsingData selectSubtitle;
        /// <summary>
        /// 热门提问是否显示
        /// </summary>
        private bool isHotIssueVisible = true;
        /// <summary>
        /// 热门提问交互是否可用
        /// </summary>
        private bool hotIssueIsEnabled = true;

        #endregion

        private Visibility isProgressVisibility = Visibility.Collapsed;
        /// <summary>
        /// 是否是没有记录的提示
        /// </summary>
        private bool isDataNull = false;
        private string dataNullText;
        /// <summary>
        /// 聊天输入控件是否可用
        /// </summary>
        private bool isEnabledChatTextBox = true;

        private Visibility errorRetryVisibility = Visibility.Collapsed;

        /// <summary>
        /// Null whenever no tip is pending; the Tick handler sets it back to null, so the next tip
        /// builds a fresh timer.
        /// </summary>
        private DispatcherTimer tipTimer;


        /// <summary>
        /// A null item leaves ChatVideoItemDetail unset and Subtitles empty; the API token is read
        /// once here, so the process keeps the token current at construction.
        /// </summary>
        public ChatVideoDetail(ChatVideoItem chatVideoItem)
        {
            if (chatVideoItem != null)
            {
                ChatVideoItemDetail = chatVideoItem;
            }

            chatVideoProcess = new ChatVideoProcess("", CommUtilities.Native.Passport.Passport.Instance.ApiToken);
            currentLanguage = CommUtilities.Native.Lang.GetLangCode(AppSettings.Language);
        }

        public ChatVideoItem ChatVideoItemDetail
        {
            get => chatVideoItemDetail;
            set
            {
                Set(ref chatVideoItemDetail, value);
                // content_srt of the first meta_list entry is a JSON array of segments with start,
                // end, speaker and text; value must be non-null and meta_list must have at least
                // one entry, or this line throws.
                Subtitles = JsonConvert.DeserializeObject<ObservableCollection<JsonParsingData>>(value.meta_list[0].content_srt);
                RaisePropertyChanged("Subtitles");
            }
        }

        public string SubtitlesText
        {
            get => subtitlesText;
            set
            {
                Set(ref subtitlesText, value);
            }
        }

        public Visibility SubtitlesVisibility
        {
            get => subtitlesVisibility;
            set
            {
                Set(ref subtitlesVisibility, value);
            }
        }

        /// <summary>
        /// 转写文本，原文与润色切换
        /// </summary>

        public bool IsSubtitlesVisibility
        {
            get => isSubtitlesVisibility;
            set
            {
                Set(ref isSubtitlesVisibility, value);
                // Keeps the bound Visibility in step with the bool: true gives Visible, false
                // gives Collapsed.
                SubtitlesVisibility = isSubtitlesVisibility ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        /// <summary>
        /// 是否是润色
        /// </summary>
        public bool IsSelectPolish
        {
            get => isSelectPolish;
            set
            {
                Set(ref isSelectPolish, value);
            }
        }

        RelayCommand<string> selectPolishCommand = null;

        public RelayCommand<string> SelectPolishCommand
        {
            get
            {
                return selectPolishCommand ?? (new RelayCommand<string>((string args) =>
                {
                    // The parameter is expected as text such as "True" or "False";
                    // Convert.ToBoolean gives false for null and throws FormatException for other
                    // text.
                    IsSelectPolish = Convert.ToBoolean(args);
                }));
            }
        }

        public string UserText
        {
            get => userText;
            set
            {
                // Input is capped by truncation, e.g. a 520-character paste keeps its first 500;
                // value must not be null here.
                if (value.Length > 500)
                {
                    value = value.Substring(0, 500);
                }
                Set(ref userText, value);
            }
        }

        public ObservableCollection<UIMessage> MessagesList
        {
            get => messagesList;
            set
            {
                Set(ref messagesList, value);
            }
        }

        public bool ISStreamBack
        {
            get => iSStreamBack;
            set
            {
                Set(ref iSStreamBack, value);
            }
        }

        public Visibility ChatDialogueGrid
        {
            get => chatDialogueGrid;
            set
            {
                Set(ref chatDialogueGrid, value);
            }
        }

        public string LimitedTip
        {
            get => limitedTip;
            set
            {
                Set(ref limitedTip, value);
            }
        }

        public ObservableCollection<JsonParsingData> Subtitles
        {
            get => subtitles;
            set
            {
                Set(ref subtitles, value);
            }
        }
        public JsonParsingData SelectSubtitle
        {
            get => selectSubtitle;
            set
            {
                Set(ref selectSubtitle, value);
            }
        }

        public bool IsHotIssueVisible
        {
            get => isHotIssueVisible;
            set
            {
                Set(ref isHotIssueVisible, value);
                // Showing hot questions re-enables them only when no reply is streaming, so they
                // cannot start a second request mid-stream.
                if (value && !ISStreamBack)
                {
                    HotIssueIsEnabled = true;
                }
            }
        }

        public bool HotIssueIsEnabled
        {
            get => hotIssueIsEnabled;
            set
            {
                Set(ref hotIssueIsEnabled, value);
            }
        }

        public Visibility IsProgressVisibility
        {
            get => isProgressVisibility;
            set => Set(ref isProgressVisibility, value);
        }

        public bool IsDataNull
        {
            get => isDataNull;
            set
            {
                Set(ref isDataNull, value);
            }
        }

        public string DataNullText
        {
            get => dataNullText;
            set
            {
                Set(ref dataNullText, value);
            }
        }

        public bool IsEnabledChatTextBox
        {
            get => isEnabledChatTextBox;
            set
            {
                Set(ref isEnabledChatTextBox, value);
            }
        }

        public Visibility ErrorRetryVisibility
        {
            get => errorRetryVisibility;
            set
            {
                Set(ref errorRetryVisibility, value);
            }
        }

        private RelayCommand messageEnterSendCommand = null;
        public RelayCommand MessageEnterSendCommand
        {
            get
            {
                return messageEnterSendCommand ?? (messageEnterSendCommand = new RelayCommand(async () =>
                {
                    // A send during streaming is refused with a two-second tip rather than queued.
                    if (ISStreamBack)
                    {
                        MaxSelectionLimitedCommandImp(CommUtilities.Native.Lang.Get("RetryWarning"));
                        return;
                    }

                    // Whitespace-only input is ignored; SendMessageAsync reads userText itself
                    // rather than receiving it.
                    if (!string.IsNullOrWhiteSpace(userText?.Trim()))
                    {
                        await SendMessageAsync();
                    }
                }));
            }
        }

        private RelayCommand<UIMessage> retryChatItemCommand = null;
        public RelayCommand<UIMessage> RetryChatItemCommand
        {
            get
            {
                return retryChatItemCommand ?? (new RelayCommand<UIMessage>(async (item) =>
                {
                    try
                    {
                        // Retry needs account info plus VIP or at least one point; otherwise the
                        // points dialog is shown and the retry ends whatever the dialog returns.
                        if (!CanProceedWithRequest())
                        {
                            var shop = await ShowPointsLackDialogAsync(CalculateRemainingPoints());
                            return;
                        }

                        // The UI is locked before the request and the reply is applied after it;
                        // the finally block unlocks the UI even when the request throws.
                        PrepareUIForChatRequest(item);
                        var result = await SendChatRequestAsync(item);
                        ProcessChatResponse(item, result);
                    }
                    catch (Exception ex)
                    {
                        HandleChatException(ex, item);
                    }
                    finally
                    {
                        ResetUIStateAfterChat(item);
                    }
                }));
            }
        }

        private RelayCommand<UIMessage> chatCopyCommand = null;
        public RelayCommand<UIMessage> ChatCopyCommand
        {
            get
            {
                return chatCopyCommand ?? (new RelayCommand<UIMessage>(msg =>
                {
                    if (msg == null) return;

                    CopyTextToClipboard(msg.Answer);
                    MaxSelectionLimitedCommandImp(CommUtilities.Native.Lang.Get("Replicated"));
                }));
            }
        }

        private RelayCommand<string> textCopyCommand = null;
        public RelayCommand<string> TextCopyCommand
        {
            get
            {
                return textCopyCommand ?? (new RelayCommand<string>(args =>
                {
                    // Only the exact parameter "summay" acts; it copies polishing_text from the
                    // first meta entry.
                    if (args == "summay")
                    {
                        CopyTextToClipboard(ChatVideoItemDetail.meta_list[0].polishing_text);
                        MaxSelectionLimitedCommandImp(CommUtilities.Native.Lang.Get("Replicated"));
                    }
                }));
            }
        }

        private RelayCommand<UIMessage> deleteChatItemCommand = null;
        public RelayCommand<UIMessage> DeleteChatItemCommand
        {
            get
            {
                return deleteChatItemCommand ?? (new RelayCommand<UIMessage>(async (args) =>
                {
                    if (args == null)
                        return;


                    // Deletion asks for confirmation first, and the item leaves the list only when
                    // the server reports success; WebServerException data goes to statistics and
                    // other exceptions are dropped.
                    var result = MessageDialogHelper.Show(DialogType.Cancel, LangEx.Get("Tips"), LangEx.Get("DeleteRecordTip2"), LangEx.Get("OK"));
                    if (result)
                    {
                        try
                        {
                            bool isDeleteItemsuccess = await chatVideoProcess.DeleteMessage(args.Conversation_id);
                            if (isDeleteItemsuccess)
                            {
                                MessagesList.Remove(args);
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
                }));
            }
        }
        private void CopyTextToClipboard(string text)
        {
            // A null answer is skipped so nothing is written to the clipboard.
            if (text == null) return;
            Clipboard.SetText(text);
        }

        /// <summary>
        /// Builds the message from the current userText; empty text gives promptType 0, which skips
        /// the points check and asks for a reply with no user prompt, as LoadMeaasge does for an
        /// empty history.
        /// </summary>
        public async Task SendMessageAsync()
        {
            // 初始化该消息，并清空输入框
            UIMessage aiMessage = new UIMessage { Prompt = userText };
            aiMessage.IsPromptVisibility = string.IsNullOrEmpty(UserText) ? Visibility.Collapsed : Visibility.Visible;
            int promptType = string.IsNullOrEmpty(userText) ? 0 : 1;
            aiMessage.ImgGifVisibility = true;
            // The input area is hidden while waiting; it comes back on refusal and in FinalizeUI.
            ChatDialogueGrid = Visibility.Collapsed;

            try
            {
                // On refusal the message has not yet been added to the list, so hiding its loading
                // image and restoring the input is enough.
                if (!await IsMessageSendAllowed(promptType))
                {
                    aiMessage.ImgGifVisibility = false;
                    ChatDialogueGrid = Visibility.Visible;
                    return;
                }
                await SendChatMessage(aiMessage, userText ?? "", promptType);
            }
            catch (WebServerException ex)
            {
                // WebServerException is reported to statistics; other exceptions are handled
                // below, and FinalizeUI runs in either case.
                HandleError(aiMessage, ex);
            }
            catch (Exception ex)
            {
                log.Error(ex.Message);
                aiMessage.ImgGifVisibility = false;
                aiMessage.Answer = LangEx.Get("ConvertFail");
                aiMessage.Errored = true;
            }
            finally
            {
                // Runs after success, refusal and both failure branches, restoring the input area,
                // the stream flag and hot questions.
                FinalizeUI();
            }
        }

        /// <summary>
        /// Without points info, or for promptType 0, sending is allowed with no checks; e.g.
        /// Permanent 0 + Bonus 0 = 0 opens the points dialog, 3 + 2 = 5 without VIP opens the
        /// confirmation tip, and 5 with VIP passes directly.
        /// </summary>
        private async Task<bool> IsMessageSendAllowed(int promptType)
        {
            var points = VipInfo.RecCloudAccountInfo?.Points;
            if (points == null || promptType != 1) return true;

            var reccloudPoints = points.Permanent + points.Bonus;

            if (reccloudPoints < 1)
            {
                // Allowed only if the points dialog reports a completed purchase.
                return await ShowPointsLackDialogAsync(reccloudPoints);
            }
            else if (!VipInfo.RecCloudAccountInfo.HasVip)
            {
                var userConfirmed = await ConfirmNonVipChatTip(reccloudPoints);
                if (!userConfirmed)
                {
                    return false;
                }
            }

            return true;
        }

        private async Task SendChatMessage(UIMessage aiMessage, string text, int promptType)
        {
            // The input is cleared before the request is awaited, and the message with its prompt
            // is added to the list.
            UserText = string.Empty;
            aiMessage.Time = (int)CommUtilities.Native.Utils.GetTimestamp();
            MessagesList.Add(aiMessage);
            
            // The lambda captures this local; the first streamed chunk hides the loading image and
            // clears the flag, so later chunks skip that step.
            bool isFirstCharacter = true;
            ISStreamBack = true;
            HotIssueIsEnabled = false;
            chatVideoProcess.OnCharacterReceived = (s) =>
            {
                UpdateAIMessage(aiMessage, s, ref isFirstCharacter);

                if (isFirstCharacter)
                {
                    aiMessage.ImgGifVisibility = false;
                    isFirstCharacter = false;
                }
            };
            // New messages go to the video's conversation with the last argument false; a retry of
            // a message that already has an id uses that id with true.
            var messageResult = await chatVideoProcess.SendRequest(ChatVideoItemDetail.conversation_id, currentLanguage, text, promptType, false);
            aiMessage.ImgGifVisibility = false;
            // The final answer replaces the streamed text, falling back to the returned prompt and
            // then to a fixed English notice.
            aiMessage.Answer = messageResult?.answer?.text ?? messageResult?.prompt ?? "Error: No response received.";
            // task_id becomes the message id used later for delete, retry and history
            // de-duplication.
            aiMessage.Conversation_id = messageResult.task_id;

            ChatDialogueGrid = Visibility.Visible;
            ISStreamBack = false;
        }

        /// <summary>
        /// Shows the same localized failure as the generic branch but also reports the exception
        /// data to statistics.
        /// </summary>
        private void HandleError(UIMessage aiMessage, WebServerException ex)
        {
            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
            aiMessage.ImgGifVisibility = false;
            aiMessage.Answer = LangEx.Get("ConvertFail");
            aiMessage.Errored = true;
            ISStreamBack = false;

        }

        private void FinalizeUI()
        {
            ChatDialogueGrid = Visibility.Visible;
            ISStreamBack = false;
            HotIssueIsEnabled = true;
        }

        private async Task<bool> ConfirmNonVipChatTip(int reccloudPoints)
        {
            // The tip appears only while NotVipChatTip is true; Item1 is the user's confirmation
            // and a ticked "not any more" box in Item2 turns the tip off for later sends.
            if (!AppSettings.NotVipChatTip) return true;
            var result = MessageDialogHelper.ShowCancelWithCheck(LangEx.Get("Tips"), LangEx.Get("AIChatNotVIPTip"), LangEx.Get("NotAnyMore"), null, null, pDialogWidth: 550, pMessage2: string.Format(LangEx.Get("Remaining2Points"), reccloudPoints));
            AppSettings.NotVipChatTip = !result.Item2;
            return result.Item1;
        }

        private void UpdateAIMessage(UIMessage aiMessage, string newText, ref bool isFirstCharacter)
        {
            // Appends synchronously on the application dispatcher, so chunks are added in arrival
            // order and bindings update on the UI thread.
            Application.Current.Dispatcher.Invoke(() =>
            {
                aiMessage.Answer += newText;
            });
        }



        /// <summary>
        /// Cancel resolves false at once; when Buy is chosen, the callback stores the result of
        /// DoPurchase, account info is refreshed, and that stored result is returned.
        /// </summary>
        private async Task<bool> ShowPointsLackDialogAsync(int reccloudPoints)
        {
            TaskCompletionSource<bool> taskCompletionSource = new TaskCompletionSource<bool>();

            var shouldBuy = MessageDialogHelper.ShowCancel(LangEx.Get("Tips"), LangEx.Get("PointsLackTip") + "\n" + $"{string.Format(LangEx.Get("RemainingPoints"), reccloudPoints)}", LangEx.Get("Buy"), () =>
            {
                var result  = VipInfo.DoPurchase("AI");
                taskCompletionSource.SetResult(result);
                return result;
            });

            if (!shouldBuy)
            {
                taskCompletionSource.SetResult(false);
                return await taskCompletionSource.Task;
            }

            await VipInfo.RefreshActiveInfo();
            return await taskCompletionSource.Task;
        }

        private bool CanProceedWithRequest()
        {
            // Missing account or points info blocks the request and VIP skips the point count;
            // e.g. a non-VIP with 0 permanent + 1 bonus = 1 passes.
            return VipInfo.RecCloudAccountInfo != null &&
                   VipInfo.RecCloudAccountInfo.Points != null &&
                   (VipInfo.RecCloudAccountInfo.HasVip || CalculateRemainingPoints() >= 1);
        }

        private int CalculateRemainingPoints()
        {
            // Points are permanent plus bonus; account info and Points must be non-null.
            return VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus;
        }


        /// <summary>
        /// Clears the error flag and the old answer so streaming starts from empty text; unlike a
        /// normal send, it also disables the text box.
        /// </summary>
        private void PrepareUIForChatRequest(UIMessage item)
        {
            item.Errored = false;
            item.ImgGifVisibility = true;
            item.Answer = string.Empty;

            ChatDialogueGrid = Visibility.Collapsed;
            ISStreamBack = true;
            HotIssueIsEnabled = false;
            IsEnabledChatTextBox = false;
        }

        private async Task<Message> SendChatRequestAsync(UIMessage item)
        {
            bool isFirstCharacter = true;
            chatVideoProcess.OnCharacterReceived = (s) =>
            {
                UpdateAIMessage(item, s, ref isFirstCharacter);
                if (isFirstCharacter)
                {
                    item.ImgGifVisibility = false;
                    isFirstCharacter = false;
                }
            };

            // An empty prompt becomes type 0 and is normalized to "" so the request never carries
            // null text.
            int promptType = string.IsNullOrEmpty(item.Prompt) ? 0 : 1;
            item.Prompt ??= "";

            // A message with no id yet is sent again in the video's conversation; one that has an
            // id is regenerated in place with the flag true.
            return item.Conversation_id == null
                ? await chatVideoProcess.SendRequest(ChatVideoItemDetail.conversation_id, currentLanguage, item.Prompt, promptType, false)
                : await chatVideoProcess.SendRequest(item.Conversation_id, currentLanguage, item.Prompt, promptType, true);
        }

        private void ProcessChatResponse(UIMessage item, Message result)
        {
            // Falls back to the localized failure text, not the English notice used in
            // SendChatMessage.
            item.Answer = result?.answer?.text ?? result?.prompt ?? LangEx.Get("ConvertFail");
            item.ImgGifVisibility = false;
            item.Conversation_id = result.task_id;
        }

        private void HandleChatException(Exception ex, UIMessage item)
        {
            if (ex is WebServerException)
            {
                BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                item.Answer = LangEx.Get("ConvertFail");
            }
            else
            {
                // Exceptions other than WebServerException show their raw message after an "Error"
                // prefix.
                item.Answer = $"{"Error"}: {ex.Message}";
            }
            item.Errored = true;
        }

        private void ResetUIStateAfterChat(UIMessage item)
        {
            item.ImgGifVisibility = false;

            ChatDialogueGrid = Visibility.Visible;
            ISStreamBack = false;
            IsEnabledChatTextBox = true;
            HotIssueIsEnabled = true;
        }

        /// <summary>
        /// Being async void, it cannot be awaited and it catches its own exceptions; a 200 status
        /// with no messages triggers an empty-prompt send, whose reply becomes the first entry.
        /// </summary>
        public async void LoadMeaasge()
        {
            try
            {
                var chatHistory = await chatVideoProcess.GetChatHistoryReuest(ChatVideoItemDetail.conversation_id);
                // A null history leaves the list unchanged.
                if (chatHistory == null) return;
                if (chatHistory.status == 200 && chatHistory.data?.item?.messages == null)
                {
                    await SendMessageAsync();
                    return;
                }

                // Merges new history into the existing list instead of replacing it.
                if (chatHistory.data != null && chatHistory.data.item != null && chatHistory.data.item.messages.Any())
                {
                    UpdateMessagesList(chatHistory.data.item.messages);

                }
                else if (MessagesList.Count == 0)
                {
                    MessagesList.Clear();
                }
            }
            catch (Exception ex)
            {
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
                log.Error(ex.Message);
                if (MessagesList.Count == 0)
                {
                    MessagesList.Clear();
                }
            }
        }

        private void UpdateMessagesList(IEnumerable<Message> messages)
        {
            foreach (var msg in messages)
            {
                // Skips history entries whose message_id already matches a listed Conversation_id,
                // so reloading adds no duplicates.
                if (!MessagesList.Any(m => m.Conversation_id.Equals(msg.message_id)))
                {
                    MessagesList.Add(new UIMessage
                    {
                        Prompt = msg.prompt,
                        Conversation_id = msg.message_id,
                        Answer = msg.answer?.text,
                        Time = msg.created_at,
                    });
                }
            }
        }


        /// <summary>
        /// Shows a tip for two seconds, and a new tip restarts the countdown; e.g. tips at 0 s and
        /// 1.5 s leave the second visible until 3.5 s.
        /// </summary>
        public void MaxSelectionLimitedCommandImp(string txt)
        {
            LimitedTip = txt;
            if (tipTimer == null)
            {
                tipTimer = new DispatcherTimer();
                tipTimer.Interval = TimeSpan.FromSeconds(2);
                tipTimer.Tick += (s, e) =>
                {
                    LimitedTip = "";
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
    }
}
