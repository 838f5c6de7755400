/*
 * Backs one speech-to-text result in the UI. It holds the original, polished and summary text of a
 * transcription task and saves edits back to the server. It also regenerates the summary,
 * translates the text, runs an AI chat with paged history and suggested questions, and exports the
 * text to .txt or .docx. Every server call is keyed by AudioToTextItem.task_id. Setting
 * SunmmaryData fills the text properties and starts the question load. ISStreamBack marks a
 * streamed answer in progress, and sending new chat input and enabling the hot-issue prompts both
 * check it. Chat sends, retries and summary regeneration first check the account's points.
 */
using Zenvitor.LightEditorPro.Localization;
using GalaSoft.MvvmLight.Command;
using Microsoft.Win32;
using RecCloud.CustomControl.BaseDialogs;
using RecCloud.CustomControl.Dialogs;
using RecCloud.WebServer.Model;
using RecCloud.WebServer.Model.SunmmaryResult;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

namespace Zenvitor.LightEditorPro.Models.AIVoiceToTextModel
{
    /// <summary>
    /// Observable state and commands for one transcription task's detail view; every setter goes
    /// through base.Set so bound controls get change notifications.
    /// </summary>
    class AIVoiceToTextDetail : GalaSoft.MvvmLight.ObservableObject
    {
        /// <summary>
        /// With a null item, AudioToTextItem and chatProcess stay null; LoadMoreChatMessages
        /// returns early on the null item, but the other server-calling members read
        /// AudioToTextItem directly.
        /// </summary>
        public AIVoiceToTextDetail(RecCloud.WebServer.Model.AudioToTextResult.AudioToTextItem audioToTextItem)
        {
            if (audioToTextItem != null)
            {
                this.SourceLanguage = audioToTextItem.source_language;
                AudioToTextItem = audioToTextItem;
                // The chat process is created once here and reused by every chat send, retry,
                // delete and history request, each of which replaces its OnCharacterReceived
                // callback.
                chatProcess = new RecCloud.WebServer.AIAudioToTextChatsProcess(funtionId, audioToTextItem.task_id, "1", "zh", Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ApiToken);
            }
            // Language code passed with every chat request so answers match the UI language at
            // construction time.
            currentLanguage = Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language);
            // Empty placeholder until the SunmmaryData setter replaces it with the server's
            // translation info.
            TranslationLangInfo = new SunmmaryResultTranslation();
        }

        /// <summary>
        /// Builds the plain-text body first, then lets the save dialog choose the format; the task
        /// title is the base of the suggested file name. Returns false if the dialog is cancelled
        /// or writing fails.
        /// </summary>
        public async Task<bool> ExportAsync(bool checkone, bool checktwo, bool checkthree)
        {
            string extraText = GenerateExtraText(checkone, checktwo, checkthree);
            bool isExportSuccessful = await ExportWithExtraText(AudioToTextItem.title, extraText, checkone, checktwo, checkthree);
            return isExportSuccessful;   
        }
        /// <summary>
        /// Set by the summary regeneration failure path.
        /// </summary>
        public bool Errored
        {
            get => errored;
            set => base.Set(ref errored, value);
        }
        bool errored = false;

        public bool IsSelected
        {
            get => isSelected;
            set
            {
                base.Set(ref isSelected, value);
            }
        }
        bool isSelected = false;

        public string SourceLanguage
        {
            get; set;
        }

        public SunmmaryResultTranslation TranslationLangInfo
        {
            get; set;
        }

        /// <summary>
        /// Raised around Translate's server call.
        /// </summary>
        public bool IsTranslating
        {
            get => isTranslating;
            set => base.Set(nameof(IsTranslating), ref isTranslating, value);
        }
        bool isTranslating = false;

        /// <summary>
        /// Original transcription text; edited in place and saved by ModifyCommand when
        /// IsSelectAIPolish is false.
        /// </summary>
        public string Originally
        {
            get => originally;
            set => base.Set(ref originally, value);
        }

        /// <summary>
        /// Polished (or translated) text; saved together with SummaryTextString when
        /// IsSelectAIPolish is true.
        /// </summary>
        public string PolishText
        {
            get => polishText;
            set => base.Set(ref polishText, value);
        }

        public bool SummaryImgGifVisibility
        {
            get => summaryImgGifVisibility;
            set => base.Set(ref summaryImgGifVisibility, value);
        }


        public string SummaryTextString
        {
            get => summaryTextString;
            set => base.Set(ref summaryTextString, value);
        }

        /// <summary>
        /// 100 shows the collapsed view of the original text; double.MaxValue removes the height
        /// limit.
        /// </summary>
        public double OriginallyHeight
        {
            get => originallyHeight;
            set => base.Set(ref originallyHeight, value);
        }


        public bool IsLaunchedDisplay
        {
            get => isLaunchedDisplay;
            set => base.Set(ref isLaunchedDisplay, value);
        }

        /// <summary>
        /// Edit mode is IsReadableOnly false, IsEditBtn false and the copy button collapsed; the
        /// edit, save and lost-focus commands switch these three together.
        /// </summary>
        public bool IsReadableOnly
        {
            get => isReadableOnly;
            set => base.Set(ref isReadableOnly, value);
        }

        public bool IsEditBtn
        {
            get => isEditBtn;
            set => base.Set(ref isEditBtn, value);
        }

        /// <summary>
        /// Short status message; MaxSelectionLimitedCommandImp sets it and clears it after two
        /// seconds.
        /// </summary>
        public string LimitedTip
        {
            get => limitedTip;
            set => base.Set(ref limitedTip, value);
        }

        public string ExportType
        {
            get => exportType;
            set => base.Set(ref exportType, value);
        }

        public Visibility IsVisibilityCopyBtn
        {
            get => isVisibilityCopyBtn;
            set => base.Set(ref isVisibilityCopyBtn, value);
        }

        public bool IsChoosingPopup
        {
            get => isChoosingPopup;
            set
            {
                base.Set(ref isChoosingPopup, value);
            }
        }


        public ObservableCollection<AIDialogue.UIMessage> MessagesList
        {
            get => messagesList;
            set => base.Set(ref messagesList, value);
        }

        /// <summary>
        /// Chat input. Values longer than 500 characters are cut to the first 500, so a pasted
        /// 620-character question keeps only characters 0 to 499.
        /// </summary>
        public string UserText
        {
            get => userText;
            set
            {
                if (value.Length > 500)
                {
                    value = value.Substring(0, 500);
                }
                base.Set(ref userText, value);
            }
        }

        /// <summary>
        /// Chooses which text copy and save act on: true uses PolishText, false uses Originally.
        /// </summary>
        public bool IsSelectAIPolish
        {
            get => isSelectAIPolish;
            set
            {
                base.Set(ref isSelectAIPolish, value);
            }
        }

        public AudioToTextResult.AudioToTextItem AudioToTextItem
        {
            get => audioToTextItem;
            set => base.Set(ref audioToTextItem, value);
        }

        /// <summary>
        /// Applying a server summary copies content, paragraph, summary and translation into the
        /// bound text properties and then loads the suggested questions.
        /// </summary>
        public SunmmaryResult.SunmmaryResultData SunmmaryData
        {
            get => sunmmaryData;
            set
            {
                base.Set(ref sunmmaryData, value);
                Originally = value.content;
                PolishText = value.paragraph;
                SummaryTextString = value.summary;
                // TranslationLangInfo must be assigned before the call below, because the question
                // load reads its selected_language and selected_type.
                TranslationLangInfo = value.translation;
                UpdateQuestions(TranslationLangInfo.selected_language,TranslationLangInfo.selected_type, CancellationToken.None);
            }
        }

        /// <summary>
        /// Sends a click statistic each time the chat tab (index 1) is selected.
        /// </summary>
        public int SelectedTabIndex
        {
            get => selectedTabIndex;
            set
            {
                base.Set(ref selectedTabIndex, value);
                if(value == 1)
                {
                    var dic = new Dictionary<string, string>
                    {
                        {"event_name","button_click" },
                        {"button_name","click_ai_chat" },
                        {"page_name","speech-to-text" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                }
            }
        }

        public bool IsSummaryLoaded
        {
            get => isSummaryLoaded;
            set => base.Set(ref isSummaryLoaded, value);
        }

        /// <summary>
        /// True while an answer or summary is streaming; MessageEnterSendCommand refuses to send
        /// while it is set, and IsHotIssueVisible leaves the prompts disabled.
        /// </summary>
        public bool ISStreamBack
        {
            get => iSStreamBack;
            set => base.Set(ref iSStreamBack, value);
        }

        public Visibility ChatDialogueGrid
        {
            get => chatDialogueGrid;
            set => base.Set(ref chatDialogueGrid, value);
        }

        public Visibility RetryVisibility
        {
            get => retryVisibility;
            set => base.Set(ref retryVisibility, value);
        }


        /// <summary>
        /// Up to three questions picked at random from Questions for display.
        /// </summary>
        public ObservableCollection<string> RandomQuestions
        {
            get => randomQuestions;
            set => base.Set(ref randomQuestions, value);
        }

        public ObservableCollection<string> Questions
        {
            get => questions;
            set => base.Set(ref questions, value);
        }


        public string HotIssueSeletedItem
        {
            get => hotIssueSeletedItem;
            set
            {
                base.Set(ref hotIssueSeletedItem, value);
            }
        }

        /// <summary>
        /// Lets the view react to each change of IsHotIssueVisible.
        /// </summary>
        public event Action<bool> IsHotIssueVisibleChanged; // 添加事件
        public bool previousIsHotIssueVisibleState;
        /// <summary>
        /// Showing the prompts re-enables them only when no answer is streaming; the new value is
        /// recorded in previousIsHotIssueVisibleState and raised through IsHotIssueVisibleChanged.
        /// </summary>
        public bool IsHotIssueVisible
        {
            get => isHotIssueVisible;
            set
            {
                base.Set(ref isHotIssueVisible, value);
                if (value && !ISStreamBack)
                {
                    HotIssueIsEnabled = true;
                }
                previousIsHotIssueVisibleState = value;
                IsHotIssueVisibleChanged?.Invoke(value); // 在值更改时触发事件
            }
        }

        public bool HotIssueIsEnabled
        {
            get => hotIssueIsEnabled;
            set
            {
                base.Set(ref hotIssueIsEnabled, value);
            }
        }

        public bool IsQuestionGif
        {
            get => isQuestionGif;
            set => base.Set(ref isQuestionGif, value);
        }



        /// <summary>
        /// The string argument goes through Convert.ToBoolean, so "True" or "False" (any case)
        /// select polished or original text, null gives false and any other text throws a
        /// FormatException.
        /// </summary>
        public RelayCommand<string> SelectPolishCommand
        {
            get => selectPolishCommand ?? new RelayCommand<string>((args) =>
            {
                var isSelect = Convert.ToBoolean(args);
                IsSelectAIPolish = isSelect;
            });
        }

        public RelayCommand<string> IsLaunchedDisplayCommand
        {
            get
            {
                return isLaunchedDisplayCommand ?? (isLaunchedDisplayCommand = new RelayCommand<string>(args =>
                {
                    // "launched" expands the original text to full height; any other argument
                    // collapses it back to 100.
                    if (args == "launched")
                    {
                        IsLaunchedDisplay = false;
                        OriginallyHeight = double.MaxValue;
                    }
                    else
                    {
                        IsLaunchedDisplay = true;
                        OriginallyHeight = 100;
                    }
                }));
            }
        }

        /// <summary>
        /// Switches into edit mode after recording the click.
        /// </summary>
        public RelayCommand EditBtnCommand
        {
            get
            {
                return editBtnCommand ?? (editBtnCommand = new RelayCommand(() =>
                {
                    var dic = new Dictionary<string, string>
                    { 
                        {"event_name","button_click" },
                        {"button_name","click_edit" },
                           { "page_name","speech-to-text" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                    IsReadableOnly = false;
                    IsEditBtn = false;
                    IsVisibilityCopyBtn = Visibility.Collapsed;
                }));
            }
        }

        public RelayCommand ModifyCommand
        {
            get
            {
                return modifyCommand ??
                       (modifyCommand = new RelayCommand(async () =>
                       {
                           // Edit mode is left before the save call, so the text becomes read-only
                           // again even when saving fails.
                           IsVisibilityCopyBtn = Visibility.Visible;
                           IsReadableOnly = true;
                           IsEditBtn = true;
                           try
                           {
                               var aiprocess = new RecCloud.WebServer.AIAudioToTextProcess(funtionId, AudioToTextItem.title, Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ApiToken, "", 0, Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language));
                               // Polished saves send the polished text and the summary; original
                               // saves send the title and original text.
                               if (IsSelectAIPolish)
                               {
                                   await aiprocess.UpdateTaskAsync(AudioToTextItem.task_id, PolishText, "origin", 0, SummaryTextString);
                               }
                               else
                               {
                                   await aiprocess.OriginalUpdateTaskAsync(AudioToTextItem.task_id, AudioToTextItem.title, Originally);
                               }
                               // Shown only when the update call did not throw; failures are
                               // logged and, for web server errors, their Data is reported.
                               MaxSelectionLimitedCommandImp(Zenvitor.CommUtilities.Native.Lang.Get("SaveSuccessfully"));
                           }
                           catch (Exception ex)
                           {
                               log.InfoFormat("AI润色更新任务时发生错误: {0}.", ex);
                               if (ex is RecCloud.WebServer.Exceptions.WebServerException serverException)
                               {
                                   BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                               }
                           }
                       }));
            }
        }

        /// <summary>
        /// Same save as ModifyCommand without the success tip, for saving on the caller's
        /// initiative.
        /// </summary>
        public async Task NotifySilent()
        {
            IsVisibilityCopyBtn = Visibility.Visible;
            IsReadableOnly = true;
            IsEditBtn = true;
            try
            {
                var aiprocess = new RecCloud.WebServer.AIAudioToTextProcess(funtionId, AudioToTextItem.title, Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ApiToken, "", 0, Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language));
                if (IsSelectAIPolish)
                {
                    await aiprocess.UpdateTaskAsync(AudioToTextItem.task_id, PolishText, "origin", 0, SummaryTextString);
                }
                else
                {
                    await aiprocess.OriginalUpdateTaskAsync(AudioToTextItem.task_id, AudioToTextItem.title, Originally);
                }
            }
            catch (Exception ex)
            {
                log.InfoFormat("AI润色更新任务时发生错误: {0}.", ex);
                if (ex is RecCloud.WebServer.Exceptions.WebServerException serverException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
            }
        }

        public RelayCommand MessageEnterSendCommand
        {
            get
            {
                return messageEnterSendCommand ??
                      (messageEnterSendCommand = new RelayCommand(async () =>
                      {
                          // A second question cannot start while one is streaming because both
                          // would share chatProcess and its single OnCharacterReceived callback.
                          if (ISStreamBack)
                          {
                              // 当前正在回答中，提示用户稍后发送
                              MaxSelectionLimitedCommandImp(Zenvitor.CommUtilities.Native.Lang.Get("RetryWarning"));
                              return;
                          }
                          // 发起新的对话请求
                          await SendMessageAsync();
                      }));
            }
        }

        public RelayCommand<int> SelectTabIndexCommand
        {
            get
            {
                return selectTabIndexCommand ?? new RelayCommand<int>((index) =>
                {
                    // Uses the stored tab index rather than the argument, so history loads only
                    // when the chat tab is the current tab.
                    if (selectedTabIndex == 1)
                    {
                        LoadMoreChatMessages();
                    }
                });
            }
        }

        public RelayCommand<AIDialogue.UIMessage> DeleteChatItemCommandCommand
        {
            get
            {
                return deleteChatItemCommandCommand ?? new RelayCommand<AIDialogue.UIMessage>(async (args) =>
                {
                    if (args == null) return;
                    // Nothing is deleted unless the user confirms the dialog.
                    bool confirm = Helpers.MessageDialogHelper.Show(ViewModels.DialogType.Cancel, LangEx.Get("Tips"), Localization.Localization.Get("DeleteTip"), Localization.Localization.Get("OK"));
                    if (!confirm) return;
                    try
                    {
                        // The local entry is removed only when the server reports success; any
                        // exception leaves the list unchanged.
                        var isDeleteItemsuccess = await chatProcess.DeleteChatHistory(Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ApiToken, args.MessageId);
                        if (isDeleteItemsuccess)
                        {
                            MessagesList.Remove(args);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (ex is RecCloud.WebServer.Exceptions.WebServerException serverException)
                        {
                            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                        }
                    }
                });
            }
        }

        /// <summary>
        /// Copies only the answer part of a chat message and shows the copied tip.
        /// </summary>
        public RelayCommand<AIDialogue.UIMessage> ChatCopyCommand
        {
            get
            {
                return chatCopyCommand ?? new RelayCommand<AIDialogue.UIMessage>((AIDialogue.UIMessage msg) =>
                {
                    if (msg == null)
                    {
                        return;
                    }
                    CopyTextToClipboard(msg.Answer);
                    MaxSelectionLimitedCommandImp(Zenvitor.CommUtilities.Native.Lang.Get("Replicated"));
                });
            }
        }

        public RelayCommand<string> CopyCommand
        {
            get
            {
                return copyCommand ?? (copyCommand = new RelayCommand<string>((args) =>
                {
                    // "touches" copies the main text chosen by IsSelectAIPolish; every other
                    // argument copies the summary.
                    if (args == "touches")
                    {
                        CopyTextToClipboard(IsSelectAIPolish ? PolishText : Originally);
                    }
                    else
                    {
                        CopyTextToClipboard(SummaryTextString);
                    }
                    var dic = new Dictionary<string, string> {
                            {"event_name","button_click" },
                            {"button_name","btn-copy" },
                            {"page_name","speech-to-text" }
                        };
                    // Statistics label: "original" for the main text, "summary" otherwise.
                    dic["source"] = args == "touches" ? "original" : "summary";
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                    MaxSelectionLimitedCommandImp(Zenvitor.CommUtilities.Native.Lang.Get("Replicated"));
                }));
            }
        }

        /// <summary>
        /// Restores read-only mode when the editor loses focus without saving anything.
        /// </summary>
        public RelayCommand TextBoxLostFocusCommand
        {
            get
            {
                return textBoxLostFocusCommand ?? (textBoxLostFocusCommand = new RelayCommand(() =>
                {
                    IsVisibilityCopyBtn = Visibility.Visible;
                    IsReadableOnly = true;
                    IsEditBtn = true;
                }));
            }
        }

        public RelayCommand<AIDialogue.UIMessage> RetryChatItemCommandCommand
        {
            get
            {
                return retryChatItemCommandCommand ?? new RelayCommand<AIDialogue.UIMessage>(async (item) =>
                {
                    try
                    {
                        // Without a VIP flag or at least one point the retry stops after the
                        // points dialog, whatever the purchase outcome.
                        if (!CanProceedWithRequest())
                        {
                            var purchaseCompleted = await ShowPointsLackDialogAsync(CalculateRemainingPoints());
                            return;
                        }
                        // The old answer is cleared so the streamed characters build the new one
                        // from empty.
                        item.Errored = false;
                        item.ImgGifVisibility = true;
                        item.Answer = string.Empty;
                        ChatDialogueGrid = Visibility.Collapsed;
                        ISStreamBack = true;
                        HotIssueIsEnabled = false;
                        bool isFirstCharacter = true;
                        // The callback is replaced for this retry; the first chunk hides the
                        // loading animation through the captured isFirstCharacter flag.
                        chatProcess.OnCharacterReceived = (s) =>
                        {
                            UpdateAIMessage(item, s, ref isFirstCharacter);
                            if (isFirstCharacter)
                            {
                                item.ImgGifVisibility = false;
                                isFirstCharacter = false;
                            }
                        };
                        // The retry resends the stored prompt with the message's own id instead of
                        // the task id used by new questions.
                        ChatAnswer result = await chatProcess.SendRequest(item.Prompt, item.MessageId, currentLanguage);
                        // The final answer replaces the streamed text; answer.text is preferred,
                        // then text, then a failure message.
                        item.Answer = result?.answer?.text ?? result?.text ?? LangEx.Get("ConvertFail");
                        item.ImgGifVisibility = false;
                    }
                    catch (Exception ex)
                    {
                        HandleChatException(ex, item);
                    }
                    finally
                    {
                        ResetUIStateAfterChat(item);
                    }
                });
            }
        }
        /// <summary>
        /// Checked before a retry: account info and points must exist, and the user is VIP or holds
        /// at least one point. Example: Permanent 0 and Bonus 1 give 1, so a non-VIP may proceed.
        /// </summary>
        private bool CanProceedWithRequest()
        {
            return VipInfo.RecCloudAccountInfo != null
                && VipInfo.RecCloudAccountInfo.Points != null
                && (VipInfo.RecCloudAccountInfo.HasVip || CalculateRemainingPoints() >= 1);
        }

        /// <summary>
        /// Spendable points are permanent plus bonus; 3 permanent and 2 bonus give 5.
        /// </summary>
        private int CalculateRemainingPoints()
        {
            return VipInfo.RecCloudAccountInfo.Points.Permanent
                + VipInfo.RecCloudAccountInfo.Points.Bonus;
        }

        /// <summary>
        /// Web server errors are reported and shown as a generic failure; other exceptions show
        /// their message after "Error: ". Both mark the message as errored.
        /// </summary>
        private void HandleChatException(Exception ex, AIDialogue.UIMessage item)
        {
            if (ex is RecCloud.WebServer.Exceptions.WebServerException)
            {
                BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                item.Answer = LangEx.Get("ConvertFail");
            }
            else
            {
                item.Answer = "Error: " + ex.Message;
            }
            item.Errored = true;
        }


        /// <summary>
        /// Runs after every retry, success or failure, so input and prompts become usable again.
        /// </summary>
        private void ResetUIStateAfterChat(AIDialogue.UIMessage item)
        {
            item.ImgGifVisibility = false;
            ChatDialogueGrid = Visibility.Visible;
            ISStreamBack = false;
            HotIssueIsEnabled = true;
        }


        public RelayCommand SummaryRegenerateCommand
        {
            get
            {
                return summaryRegenerateCommand ?? (summaryRegenerateCommand = new RelayCommand(async () =>
                {
                    var dic = new Dictionary<string, string>
                    {
                        { "event_name", "button_click" },
                        { "button_name", "btn-retry" },
                        { "page_name", "speech-to-text" }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                    // On a points shortfall or a declined non-VIP prompt, the chat area is shown
                    // again and nothing is regenerated.
                    bool isPointsAvailable = await EnsurePointsAvailableAsync();
                    if (!isPointsAvailable)
                    {
                        ChatDialogueGrid = Visibility.Visible;
                        return;
                    }
                    // The confirmation shows the cost and the current point total; only Continue
                    // starts regeneration.
                    if (Helpers.MessageDialogHelper.ShowCancel(LangEx.Get("Tips"), string.Format(Localization.Localization.Get("RegenerateConsumption")) + "\n" + string.Format(Localization.Localization.Get("RemainingPoints"), VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus), Localization.Localization.Get("Continue")))
                    {
                        // The summary is cleared before streaming so received characters build the
                        // new one from empty.
                        IsSummaryLoaded = false;
                        SummaryTextString = "";
                        try
                        {
                            var aiprocess = new RecCloud.WebServer.AIAudioToTextProcess(funtionId, AudioToTextItem.title, Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ApiToken, "", 0, Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language));
                            SummaryImgGifVisibility = true;
                            ISStreamBack = true;
                            // Summary characters are appended on the UI thread through the
                            // dispatcher; the first one hides the loading animation.
                            aiprocess.OnSummaryCharacterReceived = (s) =>
                            {
                                Application.Current.Dispatcher.Invoke(() =>
                                {
                                    SummaryTextString += s;
                                    SummaryImgGifVisibility = false;
                                });
                            };

                            // After the stream ends, the returned result's text replaces what was
                            // streamed; a null result shows the no-data message.
                            var textSummaryQAQ = await aiprocess.AiTextSummaryQAQ(AudioToTextItem.task_id);
                            // Two-second pause before the streamed text is replaced by the final
                            // result.
                            await Task.Delay(2000);
                            if (textSummaryQAQ != null)
                            {
                                SummaryTextString = textSummaryQAQ?.answer?.text ?? textSummaryQAQ?.text ?? LangEx.Get("ConvertFail");
                                IsSummaryLoaded = true;
                                ISStreamBack = false;
                            }
                            else
                            {
                                SummaryTextString = Zenvitor.CommUtilities.Native.Lang.Get("DataIsNull");
                                IsSummaryLoaded = false;
                                ISStreamBack = false;
                            }
                        }
                        catch (Exception ex)
                        {
                            // An exception whose message is exactly "JsonError" shows the
                            // history-failed text; web server errors are reported and show the
                            // conversion failure text.
                            if (ex.Message.Equals("JsonError"))
                            {
                                SummaryTextString = Zenvitor.CommUtilities.Native.Lang.Get("HistoryFailed");
                            }
                            else if (ex is RecCloud.WebServer.Exceptions.WebServerException serverException)
                            {
                                BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                                SummaryTextString = Zenvitor.CommUtilities.Native.Lang.Get("ConvertFail");
                            }
                            log.InfoFormat($"An error occurred while updating the task with AI text summary: {ex}");
                            IsSummaryLoaded = false;
                            ISStreamBack = false;
                            Errored = true;
                            RetryVisibility = Visibility.Visible;
                        }
                        finally
                        {
                            // Runs last, so IsSummaryLoaded ends true and ISStreamBack false on
                            // every path, including the failure branches above.
                            SummaryImgGifVisibility = false;
                            ISStreamBack = false;
                            IsSummaryLoaded = true;
                        }
                    }
                }));
            }
        }
        public RelayCommand HotIssueRandomCommand
        {
            get
            {
                return hotIssueRandomCommand ?? (hotIssueRandomCommand = new RelayCommand(() =>
                {
                    // Shuffles by sorting on random keys and keeps three; with fewer than three
                    // questions all of them are kept.
                    var selectedQuestions = Questions.OrderBy(x => random.Next()).Take(3).ToList();
                    RandomQuestions.Clear();
                    foreach (var questionn in selectedQuestions)
                    {
                        RandomQuestions.Add(questionn);
                    }
                }));
            }
        }
        public RelayCommand<string> HotIssueCommand
        {
            get
            {
                return hotIssueCommand ?? new RelayCommand<string>((item) =>
                {
                    // Clears any typed text and hides the prompt list before the chosen question
                    // goes into the input, where the 500-character limit also applies.
                    if (!string.IsNullOrEmpty(UserText))
                    {
                        UserText = "";
                    }
                    IsHotIssueVisible = false;
                    UserText = item;
                });
            }
        }
        /// <summary>
        /// Sections are added in the order polished, original, summary, each as a localized
        /// heading, a blank line, the text and a blank line. Example: checkone and checktwo give
        /// the polished section followed by the summary section.
        /// </summary>
        private String GenerateExtraText(bool checkone, bool checktwo, bool checkthree)
        {
            string allText = string.Empty;
            if (checkone)
            {
                allText += $"{LangEx.Get("AITouchUp")}\n\n{PolishText}\n\n";
            }
            if (checkthree)
            {
                allText += $"{LangEx.Get("OriginalText")}\n\n{Originally}\n\n";
            }
            if (checktwo)
            {
                allText += $"{LangEx.Get("IntelligentSummary")}\n\n{SummaryTextString}\n\n";
            }
            return allText;
        }

        private async Task<bool> ExportWithExtraText(string fileName, string extraText, bool checkone, bool checktwo, bool checkthree)
        {
            try
            {
                // The suggested name is the title, the localized label in single quotes and a
                // timestamp such as 20240105-093012, with invalid file-name characters turned into
                // '-'.
                SaveFileDialog saveFileDialog = new SaveFileDialog
                {
                    Filter = "Text Files (*.txt)|*.txt|Word Document (*.docx)|*.docx|All files (*.*)|*.*",
                    FileName = MakeValidFileName(fileName + "-'" + Zenvitor.LightEditorPro.Localization.Localization.Get("AIText") + "'-" + DateTime.Now.ToString("yyyyMMdd-HHmmss"))
                };
                if (saveFileDialog.ShowDialog() == true)
                {
                    string outPath = saveFileDialog.FileName;
                    // The format follows the extension of the chosen path, lower-cased, so
                    // "Notes.DOCX" is written as a Word file.
                    string extension = Path.GetExtension(outPath).ToLower();

                    try
                    {
                        if (extension == ".txt")
                        {
                            await ExportToTextFile(outPath, extraText);
                        }
                        else if (extension == ".docx")
                        {
                            await ExportToWordFile(outPath, extraText, checkone, checktwo, checkthree);
                        }
                        MaxSelectionLimitedCommandImp(Zenvitor.CommUtilities.Native.Lang.Get("ExportSuccessfully"));
                        var dic = new Dictionary<string, string>
                        {
                             { "event_name", "button_click" },
                             { "button_name", "real_download" },
                             { "page_name", "speech-to-text" }
                        };

                        // checkone maps to "original_text", checktwo to "summary" and checkthree
                        // to "content". Example: checkone with checkthree gives
                        // "original_text+content"; with nothing checked no content key is sent.
                        if (checkone && checktwo && checkthree)
                        {
                            dic["content"] = "original_text+summary+content";
                        }
                        else if (checkone && checktwo)
                        {
                            dic["content"] = "original_text+summary";
                        }
                        else if (checkone && checkthree)
                        {
                            dic["content"] = "original_text+content";
                        }
                        else if (checktwo && checkthree)
                        {
                            dic["content"] = "summary+content";
                        }
                        else if (checkone)
                        {
                            dic["content"] = "original_text";
                        }
                        else if (checktwo)
                        {
                            dic["content"] = "summary";
                        }
                        else if (checkthree)
                        {
                            dic["content"] = "content";
                        }
                        BehaviorStatistics.RealTimeSetDataNew(dic);
                        return true;
                    }
                    catch (Exception ex)
                    {
                        log.Error("文档导出失败: " + ex.Message);
                        return false;
                    }

                }
                return false;
            }
            catch (Exception ex)
            {
                log.Error("Error: " + ex.Message);
                return false;
            }
        }

        // 将内容导出到文本文件
        private async Task ExportToTextFile(string outPath, string extraText)
        {
            // File writing runs on the thread pool so the UI thread is not blocked.
            await Task.Run(() =>
            {
                System.IO.File.WriteAllText(outPath, extraText);
            });
        }

        // 将内容导出到Word文档
        private async Task ExportToWordFile(string outPath, string extraText, bool checkone, bool checktwo, bool checkthree)
        {
            // The Word file orders sections polished, summary, original, unlike the plain-text
            // order of polished, original, summary.
            await Task.Run(() =>
            {
                using (var doc = Xceed.Words.NET.DocX.Create(outPath, Xceed.Document.NET.DocumentTypes.Document))
                {

                    InsertContentWithHeading(doc, LangEx.Get("AITouchUp"), PolishText, checkone);
                    InsertContentWithHeading(doc, LangEx.Get("IntelligentSummary"), SummaryTextString, checktwo);
                    InsertContentWithHeading(doc, LangEx.Get("OriginalText"), Originally, checkthree);
                    doc.Save();
                }
            });
        }

        // 插入带标题的内容
        private void InsertContentWithHeading(Xceed.Words.NET.DocX doc, string headingText, string contentText, bool condition)
        {
            // Unchecked sections add nothing; checked ones add a bold 20-point Heading1, an empty
            // paragraph, the text and another empty paragraph.
            if (condition)
            {
                doc.InsertParagraph(headingText)
                   .Bold(true)
                   .FontSize(20)
                   .Heading(Xceed.Document.NET.HeadingType.Heading1);
                doc.InsertParagraph("\n");
                doc.InsertParagraph(contentText);
                doc.InsertParagraph("\n");
            }
        }


        /// <summary>
        /// Replaces each character that Path.GetInvalidFileNameChars lists with '-', so "a/b:c"
        /// becomes "a-b-c".
        /// </summary>
        private string MakeValidFileName(string name)
        {
            string invalidChars = new string(Path.GetInvalidFileNameChars());
            foreach (char c in invalidChars)
            {
                name = name.Replace(c, '-');
            }
            return name;
        }
        /// <summary>
        /// Skips the dialog and returns true once the user has turned the tip off. Otherwise shows
        /// it with the remaining points and stores the inverted second tuple item in NotVipChatTip,
        /// so ticking "not any more" stops later prompts.
        /// </summary>
        private async Task<bool> ConfirmNonVipChatTip(int reccloudPoints)
        {
            if (!AppSettings.NotVipChatTip) return true;

            var result = Helpers.MessageDialogHelper.ShowCancelWithCheck(
                LangEx.Get("Tips"),
                LangEx.Get("AIChatNotVIPTip"),
                LangEx.Get("NotAnyMore"),
                null,
                null,
                550,
                false,
                string.Format(LangEx.Get("Remaining2Points"), reccloudPoints)
            );

            AppSettings.NotVipChatTip = !result.Item2;
            return result.Item1;
        }


        /// <summary>
        /// 校验是否可以继续发起对话请求
        /// </summary>
        /// <returns>true: 可以继续 false: 中止</returns>
        private async Task<bool> EnsurePointsAvailableAsync()
        {
            // Unlike CanProceedWithRequest, the point total is checked before VIP status, so a VIP
            // with 0 points also gets the points dialog; its purchase result becomes the answer.
            int reccloudPoints = VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus;

            if (reccloudPoints < 1)
            {
                return await ShowPointsLackDialogAsync(reccloudPoints);
            }

            // Non-VIP users with points must confirm the consumption tip unless they turned it
            // off.
            if (!VipInfo.RecCloudAccountInfo.HasVip)
            {
                bool userConfirmed = await ConfirmNonVipChatTip(reccloudPoints);
                if (!userConfirmed)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// 发起对话请求的主逻辑
        /// </summary>
        private async Task SendMessageAsync()
        {
            // Reads the backing field, so empty input does nothing.
            if (string.IsNullOrEmpty(userText)) return;

            var aiMessage = new AIDialogue.UIMessage
            {
                Prompt = userText
            };

            // The question is kept before the input is cleared, so the user can type again while
            // the answer streams.
            string userQuestion = userText;
            UserText = "";

            aiMessage.ImgGifVisibility = true;
            ChatDialogueGrid = Visibility.Collapsed;

            try
            {
                // The message joins the list only after this check passes, so a declined check
                // leaves no empty entry behind.
                bool pointsCheckPassed = await EnsurePointsAvailableAsync();
                if (!pointsCheckPassed)
                {
                    aiMessage.ImgGifVisibility = false;
                    ChatDialogueGrid = Visibility.Visible;
                    return;
                }
                MessagesList.Add(aiMessage);
                bool isFirstCharacter = true;
                ISStreamBack = true;
                // Each streamed chunk is appended to this message; the first chunk hides its
                // loading animation.
                chatProcess.OnCharacterReceived = (s) =>
                {
                    UpdateAIMessage(aiMessage, s, ref isFirstCharacter);
                    if (isFirstCharacter)
                    {
                        aiMessage.ImgGifVisibility = false;
                        isFirstCharacter = false;
                    }
                };
                // New questions are sent with the task id; the id the server returns becomes the
                // message id used for retry and delete.
                ChatAnswer result = await chatProcess.SendRequest(userQuestion, AudioToTextItem.task_id, currentLanguage);
                LogChatStatistics(userQuestion);
                aiMessage.ImgGifVisibility = false;
                aiMessage.Answer = result?.answer?.text ?? result?.text ?? LangEx.Get("ConvertFail");
                aiMessage.MessageId = result.task_id;
                ChatDialogueGrid = Visibility.Visible;
                ISStreamBack = false;

            }
            catch (RecCloud.WebServer.Exceptions.WebServerException ex)
            {
                // HandleError then reports the error Data and replaces this text with the
                // localized failure message.
                aiMessage.Answer = "Error: " + ex.Message;
                HandleError(aiMessage, ex);
            }
            catch (Exception ex)
            {
                log.Error(ex.Message);
                aiMessage.ImgGifVisibility = false;
                aiMessage.Answer = LangEx.Get("ConvertFail");
                aiMessage.Errored = true;
                ChatDialogueGrid = Visibility.Visible;
                ISStreamBack = false;
            }
        }

        private void LogChatStatistics(string text)
        {
            // Only the first 300 characters of the question go into statistics; a 450-character
            // question is cut to 300.
            string truncatedText = text.Length > 300 ? text.Substring(0, 300) : text;
            var data = new Dictionary<string, string>
                {
                    { "event_name", "button_click" },
                    { "button_name", "click_ai_chat_sent" },
                    { "text", truncatedText },
                    { "task_id", AudioToTextItem.task_id },
                    { "page_name", "speech-to-text" }
                };
            BehaviorStatistics.RealTimeSetDataNew(data);
        }

        /// <summary>
        /// Marks the message failed and reports the server's error data.
        /// </summary>
        private void HandleError(AIDialogue.UIMessage aiMessage, RecCloud.WebServer.Exceptions.WebServerException ex)
        {
            BehaviorStatistics.RealTimeSetDataNew(ex.Data);
            aiMessage.ImgGifVisibility = false;
            aiMessage.Answer = LangEx.Get("ConvertFail");
            aiMessage.Errored = true;
        }

        private void UpdateAIMessage(AIDialogue.UIMessage aiMessage, string newText, ref bool isFirstCharacter)
        {
            // Dispatcher.Invoke runs the append on the UI thread whichever thread raises the
            // streaming callback, as the bound message requires.
            Application.Current.Dispatcher.Invoke(() =>
            {
                aiMessage.Answer += newText;
            });
        }

        /// <summary>
        /// Returns the purchase result when the user chooses Buy and false when they cancel. The
        /// account info is refreshed before the result is awaited.
        /// </summary>
        private async Task<bool> ShowPointsLackDialogAsync(int reccloudPoints)
        {
            // The dialog's callback completes this task with the purchase result.
            var taskCompletionSource = new TaskCompletionSource<bool>();
            bool shouldBuy = Helpers.MessageDialogHelper.ShowCancel(
                LangEx.Get("Tips"),
                Localization.Localization.Get("PointsLackTip") + "\n" + string.Format(Localization.Localization.Get("RemainingPoints"), reccloudPoints),
                Localization.Localization.Get("Buy"),
                () =>
                {
                    var purchaseResult = VipInfo.DoPurchase("AI");
                    taskCompletionSource.SetResult(purchaseResult); // 将购买结果传递给 TaskCompletionSource
                    return purchaseResult;
                }
            );
            // Cancelling completes the task with false right away.
            if (!shouldBuy)
            {
                taskCompletionSource.SetResult(false);
                return await taskCompletionSource.Task; // 返回false，表示用户未购买
            }
            await VipInfo.RefreshActiveInfo();
            return await taskCompletionSource.Task;
        }

        /// <summary>
        /// Loads suggested questions for the current translation. If that result has an empty
        /// question list, questions are generated on the server while IsQuestionGif shows a loading
        /// state. A null result leaves the lists unchanged; all exceptions are swallowed.
        /// </summary>
        public async void UpdateQuestions(String lang, int selectedType, CancellationToken token)
        {
            try
            {
                var aiprocess = new RecCloud.WebServer.AIAudioToTextProcess(funtionId, AudioToTextItem.title, Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ApiToken, "", 0, Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language));
                var result = await aiprocess.GetTranslationResult(AudioToTextItem.task_id, lang, selectedType, token);
                // With a null result both comparisons compare null with a number and are false, so
                // neither branch runs.
                if (result?.questions.Count == 0)
                {
                    IsQuestionGif = true;
                    var newResult = await aiprocess.GetQuestionResult(AudioToTextItem.task_id, token);
                    UpdateQuestions(newResult.questions);
                    IsQuestionGif = false;
                }
                if (result?.questions.Count > 0)
                {
                    UpdateQuestions(result.questions);
                }
            }
            catch (Exception)
            {

            }
        }


        /// <summary>
        /// Replaces both lists at once, so the random three always come from the new questions.
        /// </summary>
        private void UpdateQuestions(IEnumerable<string> questions)
        {
            Questions = new ObservableCollection<string>(questions);
            RandomQuestions = new ObservableCollection<string>(Questions.OrderBy(x => random.Next()).Take(3));
        }

        /// <summary>
        /// Loads the next page of chat history and appends messages not yet in the list. An empty
        /// list resets paging to page 1. The isLoading flag drops overlapping calls, and
        /// hasMoreMessage stops paging once the total is reached.
        /// </summary>
        public async void LoadMoreChatMessages()
        {
            if (MessagesList.Count == 0)
            {
                chatCurrentPage = 1;
            }
            // No task means no history to request.
            if (AudioToTextItem == null) return;

            if (isLoading)
            {
                return;
            }

            if (!hasMoreMessage) return;

            isLoading = true;

            try
            {
                var chatHistory = await chatProcess.ConversationHistoryRequest(AudioToTextItem.task_id, chatCurrentPage);
                if (chatHistory.data != null &&
                    chatHistory.data.messages != null &&
                    chatHistory.data.messages.Any())
                {
                    foreach (var msg in chatHistory.data.messages)
                    {
                        // Messages already present, matched by MessageId, are skipped, so
                        // reloading a page does not duplicate entries.
                        if (!MessagesList.Any(m => m.MessageId.Equals(msg.message_id)))
                        {
                            MessagesList.Add(new AIDialogue.UIMessage()
                            {
                                Prompt = msg.prompt,
                                MessageId = msg.message_id,
                                Answer = msg.answer?.text
                            });
                        }
                    }
                    chatCurrentPage++;
                    // The count includes messages sent in this session because they share the
                    // list. Example: total 25, after two pages of 10 the count is 20 and paging
                    // continues; at 25 it stops.
                    hasMoreMessage = MessagesList.Count < chatHistory.data.total;
                }
                else
                {
                    if (MessagesList.Count == 0)
                    {
                        MessagesList.Clear();
                    }
                }
            }
            catch (Exception ex)
            {
                if (ex is RecCloud.WebServer.Exceptions.WebServerException serverException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                }
                Console.WriteLine(ex.Message);
                if (MessagesList.Count == 0)
                {
                    MessagesList.Clear();
                }
            }
            finally
            {
                isLoading = false;
            }
        }
        /// <summary>
        /// Null text is ignored so the clipboard keeps its previous content.
        /// </summary>
        private void CopyTextToClipboard(string text)
        {
            if (text == null) return;
            System.Windows.Clipboard.SetText(text);
        }


        /// <summary>
        /// Translates the texts into lang. selectedType 1 shows translated content and summary, 2
        /// shows bilingual versions, and any other value leaves the text unchanged. Questions are
        /// refreshed from the result and the selected language and type are stored in
        /// TranslationLangInfo.
        /// </summary>
        public async void Translate(string lang, int selectedType, CancellationToken cancellationToken = default)
        {
            bool hasTranslated = false;
            try
            {
                IsTranslating = true;
                // A language already in the list is passed to the server as already translated,
                // and no success or failure statistic is sent for it.
                if (TranslationLangInfo.languages != null && TranslationLangInfo.languages.Contains(lang))
                {
                    hasTranslated = true;
                }
                var aiprocess = new RecCloud.WebServer.AIAudioToTextProcess(funtionId, AudioToTextItem.title, Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ApiToken, "", 0, Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language));
                DateTime datetime = DateTime.Now;
                var result = await aiprocess.AiTranslation(AudioToTextItem.task_id, lang, selectedType, hasTranslated, cancellationToken);
                // Elapsed seconds of the server call, sent as completeDuration, e.g. 3.5 for three
                // and a half seconds.
                double duration = (DateTime.Now - datetime).TotalSeconds;
                if (result != null)
                {
                    switch (selectedType)
                    {
                        case 1:
                            PolishText = result?.content;
                            SummaryTextString = result?.summary;
                            break;
                        case 2:
                            PolishText = result?.bilingual_content;
                            SummaryTextString = result?.bilingual_summary;
                            break;
                    }
                    Questions = new ObservableCollection<string>(result.questions);
                    RandomQuestions = new ObservableCollection<string>(Questions.OrderBy(x => random.Next()).Take(3));
                    if(!hasTranslated)
                    {
                        var dic = new Dictionary<string, string>
                    {
                        { "event_name", "edit_result" },
                        { "result", "success" },
                        { "func_name", "speech-to-text-trans" },
                        { "trans_lang", lang },
                        { "completeDuration", duration.ToString() }
                    };
                        BehaviorStatistics.RealTimeSetDataNew(dic);
                    }
                }
                // Records the returned language as selected and adds it to the list once, so later
                // calls for that language pass hasTranslated as true.
                if (TranslationLangInfo != null)
                {
                    TranslationLangInfo.selected_language = result.language;
                    if (!TranslationLangInfo.languages.Contains(result.language))
                    {
                        TranslationLangInfo.languages.Add(result.language);
                    }
                    TranslationLangInfo.selected_type = selectedType;
                }
                IsTranslating = false;
            }
            catch (Exception ex)
            {
                IsTranslating = false;
                log.InfoFormat("Translate时发生错误: {0}.", ex);
                if (!hasTranslated)
                {
                    var dic = new Dictionary<string, string>
                    {
                        { "event_name", "edit_result" },
                        { "result", "fail" },
                        { "func_name", "speech-to-text-trans" },
                        { "reason", ex.Message }
                    };
                    BehaviorStatistics.RealTimeSetDataNew(dic);
                }
                // Server errors also report their Data and show a blocking failure dialog.
                if (ex is RecCloud.WebServer.Exceptions.WebServerException serverException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    var message = Zenvitor.LightEditorPro.Localization.Localization.Get("HistoryFailed");
                    DialogResult result = ConvertFailDialog.ShowDialog(message, "", LangEx.Get("OK"), false);
                }
            }
        }

        /// <summary>
        /// Shows txt as a tip for two seconds. A repeated call restarts the running timer, so the
        /// tip stays two seconds after the latest message.
        /// </summary>
        public void MaxSelectionLimitedCommandImp(string txt)
        {
            LimitedTip = txt;
            if (tipTimer == null)
            {
                tipTimer = new System.Windows.Threading.DispatcherTimer();
                tipTimer.Interval = TimeSpan.FromSeconds(2);
                // The tick clears the tip and discards the timer, so the next call creates a fresh
                // one.
                tipTimer.Tick += (s, e) => { LimitedTip = ""; tipTimer.Stop(); tipTimer = null; };
                tipTimer.Start();
            }
            else
            {
                tipTimer.Stop();
                tipTimer.Start();
            }
        }

        string originally;
        string polishText;
        string summaryTextString;
        string userText;
        AudioToTextResult.AudioToTextItem audioToTextItem;
        SunmmaryResult.SunmmaryResultData sunmmaryData;
        int selectedTabIndex;
        Visibility retryVisibility;
        string hotIssueSeletedItem;
        /// <summary>
        /// Next history page to request; starts at 1 and grows by one after each non-empty page.
        /// </summary>
        private int chatCurrentPage = 1;
        /// <summary>
        /// Set for the duration of a history request so overlapping loads return early.
        /// </summary>
        public bool isLoading = false;
        /// <summary>
        /// Becomes false once the list holds the server's total, which stops further history
        /// requests.
        /// </summary>
        private bool hasMoreMessage = true;
        private string currentLanguage = "";
        /// <summary>
        /// Shared by all question shuffles.
        /// </summary>
        Random random = new Random();
        #region XML Property
        bool isSummaryLoaded = true;
        bool iSStreamBack = false;
        double originallyHeight = 100;
        Visibility chatDialogueGrid = Visibility.Visible;
        ObservableCollection<string> randomQuestions = new ObservableCollection<string>();
        ObservableCollection<string> questions = new ObservableCollection<string>();
        bool summaryImgGifVisibility = false;
        bool isHotIssueVisible;
        bool isLaunchedDisplay = true;
        bool isReadableOnly = true;
        bool isEditBtn = true;
        string limitedTip = "";
        string exportType = "TXT";
        Visibility isVisibilityCopyBtn = Visibility.Visible;
        bool isChoosingPopup = false;
        bool hotIssueIsEnabled = true;
        bool isQuestionGif = false;
        /// <summary>
        /// Clears LimitedTip; null when no tip is showing.
        /// </summary>
        System.Windows.Threading.DispatcherTimer tipTimer;
        ObservableCollection<AIDialogue.UIMessage> messagesList = new ObservableCollection<AIDialogue.UIMessage>();
        #endregion
        /// <summary>
        /// Polished text is the default target of copy and save.
        /// </summary>
        bool isSelectAIPolish = true;

        /// <summary>
        /// Shared chat client; its streaming callback is replaced by each send or retry.
        /// </summary>
        RecCloud.WebServer.AIAudioToTextChatsProcess chatProcess;
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(AIVoiceToTextDetail));
        #region Command

        RelayCommand<string> selectPolishCommand = null;
        RelayCommand<string> isLaunchedDisplayCommand = null;
        RelayCommand editBtnCommand = null;
        RelayCommand modifyCommand = null;
        RelayCommand messageEnterSendCommand = null;
        RelayCommand<int> selectTabIndexCommand = null;
        RelayCommand<AIDialogue.UIMessage> deleteChatItemCommandCommand = null;
        RelayCommand<AIDialogue.UIMessage> chatCopyCommand = null;
        RelayCommand<string> copyCommand = null;
        RelayCommand textBoxLostFocusCommand = null;
        RelayCommand<AIDialogue.UIMessage> retryChatItemCommandCommand = null;
        RelayCommand summaryRegenerateCommand = null;
        RelayCommand hotIssueRandomCommand = null;
        RelayCommand<string> hotIssueCommand = null;
        /// <summary>
        /// Function id passed to every server process this class creates.
        /// </summary>
        private static string funtionId = "aiVoiceToText";
        #endregion
    }
}
