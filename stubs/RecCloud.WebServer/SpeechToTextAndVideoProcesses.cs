// Stand-in (continued; see Processes.cs): speech-to-text with its summary, translation and
// chat, chat with a video, the history, the video translation service and the equity lookups.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Helper;
using RecCloud.WebServer.Model;
using RecCloud.WebServer.Model.AITextToVoice;
using RecCloud.WebServer.Model.ChatVideo;
using RecCloud.WebServer.Model.SunmmaryResult;

namespace RecCloud.WebServer
{
    /// <summary>Speech to text of an uploaded file, and the summary, translation and questions of a record.</summary>
    public class AIAudioToTextProcess
    {
        private readonly string functionId;
        private readonly string title;
        private readonly string apiToken;
        private readonly string uid;
        private readonly int cutDuration;
        private readonly string appLang;

        /// <summary>cutDuration: seconds to convert for a trial (0: all).</summary>
        public AIAudioToTextProcess(string functionId, string title, string apiToken, string uid, int cutDuration, string appLang)
        {
            this.functionId = functionId;
            this.title = title;
            this.apiToken = apiToken;
            this.uid = uid;
            this.cutDuration = cutDuration;
            this.appLang = appLang;
        }

        public Action<int> ProgressCallBack;

        /// <summary>Gets the text of a streamed summary as it arrives.</summary>
        public Action<string> OnSummaryCharacterReceived;

        /// <summary>Converts the uploaded file (its cloud id) to text.</summary>
        public async Task<AudioToTextResult.AudioToTextItem> AiAudioToText(string uniqid, double duration)
        {
            var data = await HttpHelper.RunTask("ai/audio-to-text/tasks", new { uniqid, title, duration, cut_duration = cutDuration, app_lang = appLang, function_id = functionId }, apiToken, ProgressCallBack);
            return data.ToObject<AudioToTextResult.AudioToTextItem>();
        }

        public async Task<AudioToTextResult> GetTaskResult(string task_id, double duration)
        {
            var data = await HttpHelper.PollTask("ai/audio-to-text/tasks/" + task_id, apiToken, ProgressCallBack);
            return new AudioToTextResult { data = new AudioToTextResult { items = new List<AudioToTextResult.AudioToTextItem> { data.ToObject<AudioToTextResult.AudioToTextItem>() } } };
        }

        /// <summary>The text (content) and address of a record.</summary>
        public Task<AudioToTextResult.AudioToTextItem> GetConversationDataTask(string task_id)
        {
            return HttpHelper.Request<AudioToTextResult.AudioToTextItem>("GET", "ai/audio-to-text/" + task_id, null, apiToken);
        }

        public async Task<SunmmaryResult.SunmmaryResultData> AiTextSummary(string task_id, double duration)
        {
            var data = await HttpHelper.RunTask("ai/audio-to-text/" + task_id + "/summary", new { duration, app_lang = appLang }, apiToken, ProgressCallBack);
            return data.ToObject<SunmmaryResult.SunmmaryResultData>();
        }

        /// <summary>The summary as a chat answer; its text also goes to OnSummaryCharacterReceived.</summary>
        public async Task<ChatAnswer> AiTextSummaryQAQ(string task_id)
        {
            var answer = await HttpHelper.Request<ChatAnswer>("POST", "ai/audio-to-text/" + task_id + "/summary-chat", new { app_lang = appLang }, apiToken);
            OnSummaryCharacterReceived?.Invoke(answer?.answer?.text ?? answer?.text ?? "");
            return answer;
        }

        public async Task<SunmmaryTranslationData> AiTranslation(string task_id, string language, int type, bool translated, CancellationToken token = default)
        {
            var data = await HttpHelper.RunTask("ai/audio-to-text/" + task_id + "/translation", new { language, type, translated }, apiToken, ProgressCallBack, token);
            return data.ToObject<SunmmaryTranslationData>();
        }

        public Task<SunmmaryTranslationData> GetTranslationResult(string task_id, string language, int type, CancellationToken token = default)
        {
            return HttpHelper.Request<SunmmaryTranslationData>("GET", $"ai/audio-to-text/{task_id}/translation?language={language}&type={type}", null, apiToken, token);
        }

        public Task<SunmmaryTranslationData> GetQuestionResult(string task_id, CancellationToken token = default)
        {
            return HttpHelper.Request<SunmmaryTranslationData>("GET", $"ai/audio-to-text/{task_id}/questions", null, apiToken, token);
        }

        /// <summary>Saves the edited text and summary of a record.</summary>
        public async Task<bool> UpdateTaskAsync(string task_id, string content, string language, int type, string summary)
        {
            await HttpHelper.Request("PUT", "ai/audio-to-text/" + task_id, new { content, language, type, summary }, apiToken);
            return true;
        }

        /// <summary>Saves the edited original text of a record.</summary>
        public async Task<bool> OriginalUpdateTaskAsync(string task_id, string title, string content)
        {
            await HttpHelper.Request("PUT", "ai/audio-to-text/" + task_id + "/original", new { title, content }, apiToken);
            return true;
        }
    }

    /// <summary>Questions about a speech-to-text record.</summary>
    public class AIAudioToTextChatsProcess
    {
        private readonly string functionId;
        private readonly string taskId;
        private readonly string type;
        private readonly string language;
        private readonly string apiToken;

        public AIAudioToTextChatsProcess(string functionId, string taskId, string type, string language, string apiToken)
        {
            this.functionId = functionId;
            this.taskId = taskId;
            this.type = type;
            this.language = language;
            this.apiToken = apiToken;
        }

        public Action<string> OnCharacterReceived;

        /// <summary>Asks a question (messageId: the question answered again, or the record); the answer also goes to OnCharacterReceived.</summary>
        public async Task<ChatAnswer> SendRequest(string question, string messageId, string appLang)
        {
            var answer = await HttpHelper.Request<ChatAnswer>("POST", "ai/audio-to-text/" + taskId + "/chats", new { question, message_id = messageId, app_lang = appLang, type }, apiToken) ?? new ChatAnswer();
            OnCharacterReceived?.Invoke(answer.answer?.text ?? answer.text ?? "");
            return answer;
        }

        public async Task<ChatHistoryResult> ConversationHistoryRequest(string task_id, int page)
        {
            return new ChatHistoryResult { status = 200, data = await HttpHelper.Request<ChatHistoryData>("GET", $"ai/audio-to-text/{task_id}/chats?page={page}", null, apiToken) };
        }

        public async Task<bool> DeleteChatHistory(string apiToken, string messageId)
        {
            await HttpHelper.Request("POST", "ai/audio-to-text/" + taskId + "/chats/delete", new { message_id = messageId }, apiToken);
            return true;
        }
    }

    /// <summary>The speech-to-text records of the account.</summary>
    public class AllHistoryRequestProcess
    {
        private readonly string functionId;

        public AllHistoryRequestProcess(string functionId)
        {
            this.functionId = functionId;
        }

        public Task<AudioToTextResult> AllHistoryRequest(string apiToken, string name, int page)
        {
            return HttpHelper.Request<AudioToTextResult>("GET", $"ai/audio-to-text?page={page}&name={Uri.EscapeDataString(name ?? "")}", null, apiToken);
        }

        public async Task<bool> GetUpdateData(string task_id, string title, string apiToken)
        {
            await HttpHelper.Request("PUT", "ai/audio-to-text/" + task_id + "/title", new { title }, apiToken);
            return true;
        }

        public async Task<bool> DeleteSpeechToTextRecords(List<string> taskIds, int type, string apiToken)
        {
            await HttpHelper.Request("POST", "ai/audio-to-text/delete", new { task_ids = taskIds, type }, apiToken);
            return true;
        }
    }

    /// <summary>Conversations about a video: the analysis of an uploaded video, then questions.</summary>
    public class ChatVideoProcess
    {
        private readonly string functionId;
        private string apiToken;

        public ChatVideoProcess(string functionId, string apiToken)
        {
            this.functionId = functionId;
            this.apiToken = apiToken;
        }

        public Action<int> ProgressCallBack;

        public Action<string> OnCharacterReceived;

        public void RefreshToken(string apiToken)
        {
            this.apiToken = apiToken;
        }

        /// <summary>Analyses the uploaded video (its cloud id) for a new conversation.</summary>
        public async Task<TranslateResultData> ProcessConversationTask(string uniqid, string title)
        {
            var data = await HttpHelper.RunTask("ai/chat-video/tasks", new { uniqid, title, function_id = functionId }, apiToken, ProgressCallBack);
            return data.ToObject<TranslateResultData>();
        }

        /// <summary>The analysis task's result (its result: the reply with the new conversation).</summary>
        public async Task<TranslateResultData> GetConversationDataTask(string task_id)
        {
            var data = await HttpHelper.PollTask("ai/chat-video/tasks/" + task_id, apiToken, ProgressCallBack);
            return data.ToObject<TranslateResultData>();
        }

        public Task<List<ChatVideoItem>> GetAllDatas()
        {
            return HttpHelper.Request<List<ChatVideoItem>>("GET", "ai/chat-video/conversations", null, apiToken);
        }

        public async Task<ChatHistoryResult> GetChatHistoryReuest(string conversation_id)
        {
            return new ChatHistoryResult { status = 200, data = await HttpHelper.Request<ChatHistoryData>("GET", "ai/chat-video/conversations/" + conversation_id, null, apiToken) };
        }

        /// <summary>Asks a question of the conversation (retry: ask again in the message's own conversation); the answer also goes to OnCharacterReceived.</summary>
        public async Task<Message> SendRequest(string conversation_id, string appLang, string prompt, int promptType, bool retry)
        {
            var message = await HttpHelper.Request<Message>("POST", "ai/chat-video/conversations/" + conversation_id + "/messages", new { prompt, prompt_type = promptType, app_lang = appLang, retry }, apiToken) ?? new Message();
            OnCharacterReceived?.Invoke(message.answer?.text ?? "");
            return message;
        }

        public async Task<bool> UpdateTitle(string conversation_id, string title)
        {
            await HttpHelper.Request("PUT", "ai/chat-video/conversations/" + conversation_id, new { title }, apiToken);
            return true;
        }

        public async Task<bool> DeleteItem(string conversation_id, int type)
        {
            await HttpHelper.Request("POST", "ai/chat-video/conversations/delete", new { conversation_ids = new[] { conversation_id }, type }, apiToken);
            return true;
        }

        public async Task<bool> DeleteMessage(string message_id)
        {
            await HttpHelper.Request("POST", "ai/chat-video/messages/delete", new { message_id }, apiToken);
            return true;
        }
    }
}

namespace RecCloud.WebServer.Model
{
    /// <summary>What speech-to-text costs and what is left, for the tool's function.</summary>
    public static class AudioToTextEquityServer
    {
        public static Task<AudioToTextEquity> GetAudioToTextEquity(string functionId, string apiToken, string appLang)
        {
            return HttpHelper.Request<AudioToTextEquity>("GET", $"ai/audio-to-text/equity?app_lang={appLang}", null, apiToken);
        }
    }

    /// <summary>Video translation (dubbing): tasks, their subtitles, voices and styles, and the records.</summary>
    public static class VideoTranslateServer
    {
        /// <summary>Where the requests come from (the client), sent with new tasks.</summary>
        public static string SourceParam => "pc";

        public static async Task<VideoTranslateData> StartTranslate(object requestData, string apiToken, Action<int> progress, CancellationToken token = default)
        {
            var data = await HttpHelper.RunTask("ai/video-translation/tasks", requestData, apiToken, progress, token);
            return data.ToObject<VideoTranslateData>();
        }

        public static Task<VideoTranslateData> GetVideoTranslateResult(string taskId, string apiToken)
        {
            return HttpHelper.Request<VideoTranslateData>("GET", "ai/video-translation/" + taskId, null, apiToken);
        }

        public static Task<TranslateResultData> TranslateSingleSubtitle(string taskId, string text, string apiToken)
        {
            return HttpHelper.Request<TranslateResultData>("POST", "ai/video-translation/" + taskId + "/subtitle", new { text }, apiToken);
        }

        public static async Task<List<TranslateLangInfo>> GetVideoTranslateLangs(string appLang, string apiToken)
        {
            return await HttpHelper.Request<List<TranslateLangInfo>>("GET", "ai/video-translation/languages?app_lang=" + appLang, null, apiToken) ?? new List<TranslateLangInfo>();
        }

        public static Task<SoundCategoriesData> GetTranslationSoundTypesAsync(string language, string appLang, string apiToken)
        {
            return HttpHelper.Request<SoundCategoriesData>("GET", $"ai/speech/categories?language={language}&app_lang={appLang}", null, apiToken);
        }

        public static Task<VoicesData> GetVoicesAsync(object para, string apiToken)
        {
            return HttpHelper.Request<VoicesData>("POST", "ai/speech/voices", para, apiToken);
        }

        public static async Task<string> CreateTranslateRetryTask(string taskId, string apiToken)
        {
            return HttpHelper.TaskId(await HttpHelper.Request("POST", "ai/video-translation/" + taskId + "/retry", null, apiToken));
        }

        public static async Task<string> CreateRefreshRecordTask(object requestData, string apiToken)
        {
            return HttpHelper.TaskId(await HttpHelper.Request("POST", "ai/video-translation/refresh", requestData, apiToken));
        }

        public static async Task<string> CreateParialTranslateAudioTask(string taskId, string apiToken)
        {
            return HttpHelper.TaskId(await HttpHelper.Request("POST", "ai/video-translation/" + taskId + "/partial-audio", null, apiToken));
        }

        public static async Task<TranslateResultData> GetVideoTranslateAudioTaskResult(string audioTaskId, string apiToken, Action<int> progress, CancellationToken token = default)
        {
            var data = await HttpHelper.PollTask("ai/video-translation/audio/" + audioTaskId, apiToken, progress, token);
            return data.ToObject<TranslateResultData>();
        }

        public static async Task<TranslateResultData> StartToCreateFullAudio(string taskId, string apiToken, Action<int> progress, CancellationToken token = default)
        {
            var data = await HttpHelper.RunTask("ai/video-translation/" + taskId + "/full-audio", null, apiToken, progress, token);
            return data.ToObject<TranslateResultData>();
        }

        public static Task<TranslateProgressData> GetTranslateProgressTaskResult(IEnumerable<string> taskIds, string apiToken)
        {
            return HttpHelper.Request<TranslateProgressData>("POST", "ai/video-translation/progress", new { task_ids = taskIds }, apiToken);
        }

        public static Task<TranslateRecordDataPara> GetTranslateRecords(string apiToken, int page, string name)
        {
            return HttpHelper.Request<TranslateRecordDataPara>("GET", $"ai/video-translation?page={page}&name={Uri.EscapeDataString(name ?? "")}", null, apiToken);
        }

        public static async Task<int> GetRecordAssociationResult(string taskId, string apiToken)
        {
            var data = await HttpHelper.Request("GET", "ai/video-translation/" + taskId + "/associations", null, apiToken);
            return data?.Type == JTokenType.Object ? data.Value<int?>("count") ?? 0 : data?.ToObject<int>() ?? 0;
        }

        public static Task<TranslationEquityData> GetVideoTranslateEquity(int speakerIdentification, string apiToken)
        {
            return HttpHelper.Request<TranslationEquityData>("GET", "ai/video-translation/equity?speaker_identification=" + speakerIdentification, null, apiToken);
        }

        public static Task<TranslationEquityData> GetVideoTranslateEquity(string taskId, int speakerIdentification, string apiToken)
        {
            return HttpHelper.Request<TranslationEquityData>("GET", $"ai/video-translation/equity?task_id={taskId}&speaker_identification={speakerIdentification}", null, apiToken);
        }

        public static Task DeleteRecord(string taskId, int type, string apiToken)
        {
            return DeleteRecords(new[] { taskId }, type, apiToken);
        }

        public static Task DeleteRecords(IEnumerable<string> taskIds, int type, string apiToken)
        {
            return HttpHelper.Request("POST", "ai/video-translation/delete", new { task_ids = taskIds, type }, apiToken);
        }

        public static Task UpdateSubtitlesToServer(string taskId, object param, string apiToken) => Update(taskId, "subtitles", param, apiToken);
        public static Task UpdateSubtitleStyleToServer(string taskId, object param, string apiToken) => Update(taskId, "subtitle-styles", param, apiToken);
        public static Task UpdateVoiceToServer(string taskId, object param, string apiToken) => Update(taskId, "voice", param, apiToken);
        public static Task UpdateTranslateAudioTypeToServer(string taskId, object param, string apiToken) => Update(taskId, "audio-type", param, apiToken);
        public static Task UpdateSubtitleLangDisplayToServer(string taskId, object param, string apiToken) => Update(taskId, "subtitle-type", param, apiToken);
        public static Task UpdateTranslateNameToServer(string taskId, string title, string apiToken) => Update(taskId, "title", new { title }, apiToken);

        public static async Task<bool> UpdateVoicefavoritesToServer(string voiceId, string apiToken)
        {
            await HttpHelper.Request("POST", "ai/speech/voices/favorites", new { type = 1, id = voiceId }, apiToken);
            return true;
        }

        private static Task Update(string taskId, string what, object param, string apiToken)
        {
            return HttpHelper.Request("PUT", "ai/video-translation/" + taskId + "/" + what, param, apiToken);
        }
    }
}
