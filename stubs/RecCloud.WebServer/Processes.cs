// Stand-in for the RecCloud web-service client library (not served): its processes for the AI
// services (speech synthesis, speech-to-text with summary/translation/chat, chat with a video,
// video translation). Each call is one request through the suite's HTTP layer
// (Zenvitor.CommUtilities.Services.Http.HttpHelper, which sends it to the local stand-in server
// when ZENVITOR_SERVER is set); long tasks are created and then polled until their state is 1.
// A reply other than status 200 throws WebServerException with that status.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Model;
using RecCloud.WebServer.Model.AITextToVoice;
using RecCloud.WebServer.Model.ChatVideo;
using RecCloud.WebServer.Model.SunmmaryResult;
using ServicesHttp = Zenvitor.CommUtilities.Services.Http;

namespace RecCloud.WebServer.Helper
{
    public static class HttpHelper
    {
        /// <summary>The service's address; ZENVITOR_SERVER points it at the local stand-in.</summary>
        public const string Host = "https://aw.service.example/app/reccloud/v2/";

        /// <summary>How often a task is polled.</summary>
        public static TimeSpan PollInterval { get; set; } = TimeSpan.FromSeconds(1);

        public static Task<Stream> Download(string url)
        {
            return ServicesHttp.HttpHelper.Download(url);
        }

        /// <summary>Sends one request and gives its reply's data; a status other than 200 throws.</summary>
        internal static async Task<JToken> Request(string method, string path, object body, string apiToken, CancellationToken token = default)
        {
            token.ThrowIfCancellationRequested();
            var headers = new ServicesHttp.HttpHeaders();
            if (!string.IsNullOrEmpty(apiToken))
                headers.SetBearAuthorization(apiToken);
            var url = Host + path.TrimStart('/');
            var json = body == null ? "{}" : JsonConvert.SerializeObject(body);
            ServicesHttp.HttpResult result;
            switch (method)
            {
                case "GET": result = await ServicesHttp.HttpHelper.Get(url, headers); break;
                case "PUT": result = await ServicesHttp.HttpHelper.Put(url, json, headers, "application/json"); break;
                default: result = await ServicesHttp.HttpHelper.JsonPost(url, json, headers); break;
            }
            token.ThrowIfCancellationRequested();
            using (result)
            {
                JObject reply;
                try
                {
                    reply = JObject.Parse(result.Html ?? "");
                }
                catch (JsonException)
                {
                    throw new WebServerException(result.StatusCode == 0 ? "-1" : result.StatusCode.ToString(), result.Exception?.Message ?? "no reply");
                }
                var status = reply.Value<int?>("status") ?? result.StatusCode;
                if (status != 200)
                    throw new WebServerException(status.ToString(), reply.Value<string>("message") ?? "");
                return reply["data"];
            }
        }

        internal static async Task<T> Request<T>(string method, string path, object body, string apiToken, CancellationToken token = default)
        {
            var data = await Request(method, path, body, apiToken, token);
            return data == null || data.Type == JTokenType.Null ? default(T) : data.ToObject<T>();
        }

        /// <summary>The reply with its status kept (not thrown) for the callers that read it.</summary>
        internal static Task<SpeechResult<T>> Result<T>(string method, string path, object body, string apiToken, CancellationToken token = default)
        {
            return Result(() => Request<T>(method, path, body, apiToken, token));
        }

        /// <summary>What work gives, with the status of a failed reply kept (not thrown) for the callers that read it.</summary>
        internal static async Task<SpeechResult<T>> Result<T>(Func<Task<T>> work)
        {
            try
            {
                return new SpeechResult<T> { status = 200, message = "success", data = await work() };
            }
            catch (WebServerException e)
            {
                return new SpeechResult<T> { status = e.Code, message = e.Message };
            }
        }

        /// <summary>The id of the task a request created: its data's task_id, or the data itself.</summary>
        internal static string TaskId(JToken data)
        {
            return data?.Type == JTokenType.Object ? data.Value<string>("task_id") : data?.ToString();
        }

        /// <summary>Creates a task and polls it until its state is 1 (done) or below 0 (failed), reporting its progress.</summary>
        internal static async Task<JObject> RunTask(string path, object body, string apiToken, Action<int> progress, CancellationToken token = default)
        {
            var taskId = TaskId(await Request("POST", path, body, apiToken, token));
            return await PollTask(path + "/" + taskId, apiToken, progress, token);
        }

        internal static async Task<JObject> PollTask(string path, string apiToken, Action<int> progress, CancellationToken token = default)
        {
            while (true)
            {
                var data = (JObject)await Request("GET", path, null, apiToken, token);
                var state = data.Value<int?>("state") ?? 1;
                progress?.Invoke(data.Value<int?>("progress") ?? (state == 1 ? 100 : 0));
                if (state == 1 || state < 0)
                    return data;
                await Task.Delay(PollInterval, token);
            }
        }
    }
}

namespace RecCloud.WebServer
{
    using RecCloud.WebServer.Helper;

    /// <summary>Text to speech: voices, music, texts and the single- and multi-speaker synthesis.</summary>
    public class AITextToAudioProcess
    {
        private readonly string functionId;
        private string apiToken;

        public AITextToAudioProcess(string functionId, string apiToken)
        {
            this.functionId = functionId;
            this.apiToken = apiToken;
        }

        public AITextToAudioProcess(string apiToken) : this(null, apiToken)
        {
        }

        public Action<int> ProgressCallBack;

        /// <summary>Gets the text of a streamed answer as it arrives.</summary>
        public Action<string> OnCharacterReceived;

        public void RefreshToken(string apiToken)
        {
            this.apiToken = apiToken;
        }

        public Task<VoicesData> GetVoicesAsync(string soundType, string appLang, string language, string text, int type = 0, CancellationToken token = default)
        {
            return HttpHelper.Request<VoicesData>("POST", "ai/speech/voices", new { sound_type = soundType, app_lang = appLang, language, text, type }, apiToken, token);
        }

        public Task<SoundCategoriesData> GetTranslationSoundTypesAsync(string language, string appLang, CancellationToken token = default)
        {
            return HttpHelper.Request<SoundCategoriesData>("GET", $"ai/speech/categories?language={language}&app_lang={appLang}", null, apiToken, token);
        }

        public async Task<List<LanguageItem>> GetTranslationLanguagesAsync(string appLang, CancellationToken token)
        {
            return await HttpHelper.Request<List<LanguageItem>>("GET", $"ai/speech/languages?app_lang={appLang}", null, apiToken, token) ?? new List<LanguageItem>();
        }

        public async Task<LanguageData> GetTranslationLanguagesAsync(string appLang)
        {
            return new LanguageData { language_list = await GetTranslationLanguagesAsync(appLang, default) };
        }

        /// <summary>The language of the text (its tag), or "" when not known.</summary>
        public async Task<string> PostTranslationLangAsync(string appLang, string text, CancellationToken token = default)
        {
            var data = await HttpHelper.Request("POST", "ai/language/detect", new { app_lang = appLang, text }, apiToken, token);
            return data?.Type == JTokenType.Object ? data.Value<string>("language") ?? "" : data?.ToString() ?? "";
        }

        public async Task<List<BackgroundMusic>> GetBackgroundMusicData(string appLang)
        {
            return await HttpHelper.Request<List<BackgroundMusic>>("GET", $"ai/speech/background-music?app_lang={appLang}", null, apiToken) ?? new List<BackgroundMusic>();
        }

        public Task<EquityData> GetEquityData(string appLang, int type)
        {
            return HttpHelper.Request<EquityData>("GET", $"ai/speech/equity?app_lang={appLang}&type={type}", null, apiToken);
        }

        public Task<RandomStoryData> GetRandomStoryAsync(string appLang, int index, int type = 0)
        {
            return HttpHelper.Request<RandomStoryData>("GET", $"ai/speech/random-story?app_lang={appLang}&index={index}&type={type}", null, apiToken);
        }

        public Task<RandomData> GetRandomWordsAsync(string appLang, int index, int type = 0)
        {
            return HttpHelper.Request<RandomData>("GET", $"ai/speech/random-words?app_lang={appLang}&index={index}&type={type}", null, apiToken);
        }

        /// <summary>Translates the text into the language; status 19105 when the points are lacking.</summary>
        public async Task<TranslationResult> ExecuteTranslationProcess(string text, string languageName)
        {
            var result = await HttpHelper.Result<TranslationContent>("POST", "ai/translation", new { text, language = languageName }, apiToken);
            return new TranslationResult { status = result.status, message = result.message, data = result.data };
        }

        /// <summary>Writes a text on the keywords; the text also goes to OnCharacterReceived.</summary>
        public async Task<HelpWriteRequestResult> HelpWriteRequest(string keywords, string appLang, int type = 0, CancellationToken token = default)
        {
            var answer = await HttpHelper.Request<ChatAnswerText>("POST", "ai/speech/help-write", new { keywords, app_lang = appLang, type }, apiToken, token) ?? new ChatAnswerText();
            OnCharacterReceived?.Invoke(answer.text ?? "");
            return new HelpWriteRequestResult { status = 200, Answer = answer };
        }

        /// <summary>Single-speaker synthesis, cut at truncation characters for a trial (0: whole text).</summary>
        public Task<SpeechResult<SpeechDataBase>> ProcessSpeechTask(string format, double speechRate, int pitchRate, string text, string filename, string voice, double volume, string appLang, BackgroundMusic backgroundMusic, int truncation, CancellationToken token = default)
        {
            return HttpHelper.Result(async () => (await HttpHelper.RunTask("ai/speech/tasks", new
            {
                format, speech_rate = speechRate, pitch_rate = pitchRate, text, filename, voice, volume, app_lang = appLang,
                background_music = backgroundMusic, truncation_at = truncation, function_id = functionId
            }, apiToken, ProgressCallBack, token)).ToObject<SpeechDataBase>());
        }

        /// <summary>Single-speaker synthesis of the whole text: the task's data, or null when it failed.</summary>
        public async Task<SpeechDataBase> ProcessSpeechTask(string format, double speechRate, int pitchRate, string text, string filename, string voice, double volume)
        {
            return (await ProcessSpeechTask(format, speechRate, pitchRate, text, filename, voice, volume, "", null, 0)).data;
        }

        /// <summary>Splits a text among speakers and gives them voices.</summary>
        public Task<SpeechResult<SpeechMultipleData>> MultipleProcessMatchSpeechTask(string appLang, string text, CancellationToken token = default)
        {
            return HttpHelper.Result(async () => (await HttpHelper.RunTask("ai/speech/multiple/match", new { app_lang = appLang, text }, apiToken, ProgressCallBack, token)).ToObject<SpeechMultipleData>());
        }

        public Task<SpeechResult<SpeechMultipleData>> GetMultipleMatchSpeechResult(string task_id)
        {
            return HttpHelper.Result<SpeechMultipleData>("GET", "ai/speech/multiple/" + task_id, null, apiToken);
        }

        /// <summary>Saves the multi-speaker text (history).</summary>
        public Task Synthesis(Synthesis synthesis, CancellationToken cancellationToken = default)
        {
            return HttpHelper.Request("POST", "ai/speech/multiple", synthesis, apiToken, cancellationToken);
        }

        /// <summary>Multi-speaker synthesis.</summary>
        public Task<SpeechResult<SpeechDataBase>> SynthesisTask(SynthesisTask synthesisTask, CancellationToken token = default)
        {
            return HttpHelper.Result(async () => (await HttpHelper.RunTask("ai/speech/multiple/tasks", synthesisTask, apiToken, ProgressCallBack, token)).ToObject<SpeechDataBase>());
        }

        public Task<HistoryData> GetMultipleHistoryResult(int page = 1, string name = "")
        {
            return HttpHelper.Request<HistoryData>("GET", $"ai/speech/multiple?page={page}&name={Uri.EscapeDataString(name ?? "")}", null, apiToken);
        }

        public async Task<bool> GetUpdateData(string task_id, string title)
        {
            await HttpHelper.Request("PUT", "ai/speech/multiple/" + task_id, new { title }, apiToken);
            return true;
        }

        public async Task<bool> DeleteMultiItemHistroy(List<string> taskIds)
        {
            await HttpHelper.Request("POST", "ai/speech/multiple/delete", new { task_ids = taskIds }, apiToken);
            return true;
        }

        /// <summary>Adds the voice to (or, for type 0, removes it from) the favourites.</summary>
        public Task<SpeechResult<JToken>> PostFavorites(int type, string id)
        {
            return HttpHelper.Result<JToken>("POST", "ai/speech/voices/favorites", new { type, id }, apiToken);
        }
    }
}
