// Stand-in for the cloud AI services that the RecCloud web-service client (stubs/RecCloud.WebServer)
// calls under .../app/reccloud/v2/ai/: speech to text of an uploaded file with its summary,
// translation and questions, chat with a video, text to speech (one or several speakers) and video
// translation with dubbing. No language model runs here, so the work is plain: recognition is
// MediaRoutes' sound-span detection (its text a marker per span), speech is MediaRoutes' synthesis,
// a summary keeps the sentences richest in the text's frequent words, an answer the sentences that
// share the most words with the question, a translation marks each line with the target language,
// dubbing places the speech of each translated subtitle at its time and silences the original
// speech in the background track. Equity (points) routes answer "not paid": no allowance left.
// Uploaded files are found by their cloud id through RecCloudRoutes; all is kept in memory.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CloudApiServer
{
    public class AiRoutes : ICloudRoutes
    {
        private const int Rate = 16000;
        private const int PerPage = 20;

        private static readonly string[][] Languages =
        {
            new[] { "en", "English" }, new[] { "zh", "中文" }, new[] { "ja", "日本語" }, new[] { "ko", "한국어" },
            new[] { "fr", "Français" }, new[] { "de", "Deutsch" }, new[] { "es", "Español" }, new[] { "ru", "Русский" },
        };
        private static readonly string[] Samples = { "The quick brown fox jumps over the lazy dog.", "Once upon a time a small robot learned to sing.", "Welcome to the show; today we talk about screen recording." };
        private static readonly JObject NotPaid = new JObject { ["limit"] = 0, ["used"] = 0, ["price"] = 0, ["limit_word_count"] = 0, ["limit_duration"] = 0 };

        private readonly ConcurrentDictionary<string, JObject> records = new ConcurrentDictionary<string, JObject>();
        private readonly ConcurrentDictionary<string, JObject> conversations = new ConcurrentDictionary<string, JObject>();
        private readonly ConcurrentDictionary<string, JObject> syntheses = new ConcurrentDictionary<string, JObject>();
        private readonly ConcurrentDictionary<string, JObject> translations = new ConcurrentDictionary<string, JObject>();
        private readonly ConcurrentDictionary<string, bool> favorites = new ConcurrentDictionary<string, bool>();
        private CloudApiServer server;

        public void Register(CloudApiServer server)
        {
            this.server = server;
            server.Map("GET", "/ai/(speech/tasks|speech/multiple/match|speech/multiple/tasks|audio-to-text/tasks|audio-to-text/[^/]+/(summary|translation)|chat-video/tasks|video-translation/tasks|video-translation/audio|video-translation/[^/]+/full-audio)/(?<id>[^/]+)", server.TaskStatus);
            RegisterSpeech(server);
            RegisterAudioToText(server);
            RegisterChatVideo(server);
            RegisterVideoTranslation(server);
        }

        private void RegisterSpeech(CloudApiServer server)
        {
            server.Map("POST", "/ai/speech/voices", request => CloudReply.Data(new
            {
                items = MediaRoutes.Voices.Select(v => new { id = v, voice = v, title = v, url = "", icon = "", voice_tag = "", language = "", gender = "", favorite = favorites.ContainsKey(v) ? 1 : 0 }),
            }));
            server.Map("POST", "/ai/speech/voices/favorites", request =>
            {
                var args = request.Json;
                var id = (string)args["id"] ?? "";
                if ((int?)args["type"] == 0) favorites.TryRemove(id, out _);
                else favorites[id] = true;
                return CloudReply.Data(new { id });
            });
            server.Map("GET", "/ai/speech/categories", request => CloudReply.Data(new { categories = new[] { "all" } }));
            server.Map("GET", "/ai/speech/languages", request => CloudReply.Data(Languages.Select(l => new { language_tag = l[0], language_name = l[1] })));
            server.Map("POST", "/ai/language/detect", request => CloudReply.Data(new { language = Detect((string)request.Json["text"]) }));
            server.Map("GET", "/ai/speech/background-music", request => CloudReply.Data(new object[0]));
            server.Map("GET", "/ai/speech/equity", request => CloudReply.Data(new { equity = NotPaid }));
            server.Map("GET", "/ai/speech/random-(?<kind>story|words)", request =>
            {
                var index = (int.Parse(request.Query("index") ?? "0") + 1) % Samples.Length;
                return CloudReply.Data(request["kind"] == "story" ? (object)new { story = Samples[index], index } : new { keyword = Samples[index].Split(' ')[1], index });
            });
            server.Map("POST", "/ai/translation", request =>
            {
                var args = request.Json;
                return CloudReply.Data(new { state = 1, content = Translate((string)args["text"], (string)args["language"]) });
            });
            server.Map("POST", "/ai/speech/help-write", request =>
            {
                var keywords = Regex.Split((string)request.Json["keywords"] ?? "", @"[,，;\s]+").Where(k => k.Length > 0).ToList();
                return keywords.Count == 0 ? CloudReply.Fail(400, "keywords are required")
                    : CloudReply.Data(new { text = string.Join(" ", keywords.Select(k => "This is about " + k + ".")) });
            });
            server.Map("POST", "/ai/speech/tasks", request =>
            {
                var args = request.Json;
                var text = Truncate((string)args["text"], (int?)args["truncation_at"] ?? 0);
                if (string.IsNullOrWhiteSpace(text))
                    return CloudReply.Fail(400, "text is required");
                return CloudReply.Data(new { task_id = server.StartTask(() =>
                {
                    var speech = Faster(Speak(text, (string)args["voice"], (int?)args["volume"] ?? 100), (double?)args["speech_rate"] ?? 1);
                    var music = args["background_music"] as JObject;
                    if (!string.IsNullOrEmpty((string)music?["url"]))
                        Mix(speech, MediaRoutes.Decode(Get((string)music["url"]), 1, Rate), ((double?)music["ItemVolume"] ?? 50) / 100);
                    return Result(speech, ((string)args["filename"] ?? "speech") + "." + Format((string)args["format"]));
                }) });
            });
            server.Map("POST", "/ai/speech/multiple/match", request =>
            {
                var text = (string)request.Json["text"];
                if (string.IsNullOrWhiteSpace(text))
                    return CloudReply.Fail(400, "text is required");
                return CloudReply.Data(new { task_id = server.StartTask(() => Match(text)) });
            });
            server.Map("POST", "/ai/speech/multiple/tasks", request =>
            {
                var args = request.Json;
                var limit = (int?)args["truncation_at"] ?? 0;
                return CloudReply.Data(new { task_id = server.StartTask(() =>
                {
                    var voices = (args["characters"] as JArray ?? new JArray()).ToDictionary(c => (string)c["Character"] ?? "", c => c);
                    var speech = new List<short>();
                    var used = 0;
                    foreach (var line in args["contents"] as JArray ?? new JArray())
                    {
                        var text = limit > 0 ? Truncate((string)line["Content"], limit - used) : (string)line["Content"];
                        if (string.IsNullOrWhiteSpace(text))
                            continue;
                        used += text.Length;
                        voices.TryGetValue((string)line["character"] ?? "", out var who);
                        speech.AddRange(Faster(Speak(text, (string)line["voice"] ?? (string)who?["Voice"], (int?)who?["Volume"] ?? 100), (double?)who?["Rate"] ?? 1));
                    }
                    if (speech.Count == 0)
                        throw new TaskFailedException(-1, "no text");
                    var result = Result(speech.ToArray(), "speech." + Format((string)args["format"]));
                    if (syntheses.TryGetValue((string)args["task_id"] ?? "", out var saved))
                        saved["url"] = result["file"];
                    return result;
                }) });
            });
            server.Map("POST", "/ai/speech/multiple/delete", request => Delete(syntheses, request.Json["task_ids"]));
            server.Map("POST", "/ai/speech/multiple", request =>
            {
                var saved = request.Json;
                var id = (string)saved["task_id"];
                if (string.IsNullOrEmpty(id))
                    saved["task_id"] = id = NewId();
                var now = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
                saved["id"] = id;
                saved["title"] = syntheses.TryGetValue(id, out var old) ? old["title"] : new string(((string)saved["contents"]?.FirstOrDefault()?["Content"] ?? "").Take(20).ToArray());
                saved["url"] = old?["url"] ?? "";
                saved["created_at"] = old?["created_at"] ?? now;
                saved["updated_at"] = now;
                syntheses[id] = saved;
                return CloudReply.Data(new { task_id = id });
            });
            server.Map("GET", "/ai/speech/multiple", request => CloudReply.Data(Page(syntheses.Values, request, "created_at")));
            server.Map("GET", "/ai/speech/multiple/(?<id>[^/]+)", request => Found(syntheses, request["id"], s => s));
            server.Map("PUT", "/ai/speech/multiple/(?<id>[^/]+)", request => Found(syntheses, request["id"], s => s["title"] = request.Json["title"]));
        }

        private void RegisterAudioToText(CloudApiServer server)
        {
            server.Map("GET", "/ai/audio-to-text/equity", request => CloudReply.Data(NotPaid));
            server.Map("POST", "/ai/audio-to-text/delete", request => Delete(records, request.Json["task_ids"]));
            server.Map("POST", "/ai/audio-to-text/tasks", request =>
            {
                var args = request.Json;
                var media = Media((string)args["uniqid"]);
                if (media == null)
                    return CloudReply.Fail(404, "resource not found");
                var cut = (int?)args["cut_duration"] ?? 0;
                return CloudReply.Data(new { task_id = server.StartTask(() =>
                {
                    var samples = MediaRoutes.Decode(media.Item2, 1, Rate);
                    if (cut > 0 && samples.Length > cut * Rate)
                        Array.Resize(ref samples, cut * Rate);
                    var segments = JArray.FromObject(MediaRoutes.Recognize(samples));
                    var paragraph = string.Join(" ", segments.Select(s => (string)s["text"]));
                    var record = new JObject
                    {
                        ["task_id"] = NewId(), ["title"] = args["title"], ["duration"] = samples.Length / Rate, ["state"] = 1, ["url"] = media.Item1, ["cover"] = "",
                        ["source_language"] = Detect(paragraph), ["paragraph"] = paragraph, ["summary"] = Summarize(paragraph),
                        ["content"] = string.Join("\n", segments.Select(s => TimeSpan.FromMilliseconds((int)s["start"]).ToString(@"mm\:ss") + " " + s["text"])),
                        ["updated_at"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds(),
                        ["translation"] = new JObject { ["languages"] = new JArray(), ["selected_language"] = "", ["selected_type"] = 0 },
                        ["translations"] = new JObject(), ["chats"] = new JArray(),
                    };
                    records[(string)record["task_id"]] = record;
                    return record;
                }) });
            });
            server.Map("GET", "/ai/audio-to-text", request => CloudReply.Data(Page(records.Values, request, "updated_at")));
            server.Map("GET", "/ai/audio-to-text/(?<id>[^/]+)", request => Found(records, request["id"], r => r));
            server.Map("PUT", "/ai/audio-to-text/(?<id>[^/]+)/(?<field>title|original)", request => Found(records, request["id"], r =>
            {
                var args = request.Json;
                r["title"] = args["title"] ?? r["title"];
                r["content"] = args["content"] ?? r["content"];
                return r;
            }));
            server.Map("PUT", "/ai/audio-to-text/(?<id>[^/]+)", request => Found(records, request["id"], r =>
            {
                var args = request.Json;
                var target = IsOriginal((string)args["language"]) ? r : Translation(r, (string)args["language"]);
                var bilingual = (int?)args["type"] == 2 ? "bilingual_" : "";
                target[target == r ? "paragraph" : bilingual + "content"] = args["content"];
                target[bilingual + "summary"] = args["summary"];
                return r;
            }));
            server.Map("POST", "/ai/audio-to-text/(?<id>[^/]+)/summary", request => Found(records, request["id"], r => new JObject
            {
                ["task_id"] = server.StartTask(() => new { content = r["content"], paragraph = r["paragraph"], summary = r["summary"], translation = r["translation"] }),
            }));
            server.Map("POST", "/ai/audio-to-text/(?<id>[^/]+)/summary-chat", request => Found(records, request["id"], r => new JObject
            {
                ["status"] = 200, ["task_id"] = r["task_id"], ["text"] = r["summary"], ["answer"] = new JObject { ["text"] = r["summary"] },
            }));
            server.Map("POST", "/ai/audio-to-text/(?<id>[^/]+)/translation", request => Found(records, request["id"], r =>
            {
                var args = request.Json;
                var language = (string)args["language"] ?? "";
                return new JObject
                {
                    ["task_id"] = server.StartTask(() =>
                    {
                        var translation = Translation(r, language);
                        var languages = (JArray)r["translation"]["languages"];
                        if (!languages.Values<string>().Contains(language))
                            languages.Add(language);
                        r["translation"]["selected_language"] = language;
                        r["translation"]["selected_type"] = args["type"];
                        return translation;
                    }),
                };
            }));
            server.Map("GET", "/ai/audio-to-text/(?<id>[^/]+)/translation", request => Found(records, request["id"], r => Translation(r, request.Query("language") ?? "")));
            server.Map("GET", "/ai/audio-to-text/(?<id>[^/]+)/questions", request => Found(records, request["id"], r => new JObject
            {
                ["state"] = 1, ["questions"] = JArray.FromObject(Questions((string)r["paragraph"])),
            }));
            server.Map("POST", "/ai/audio-to-text/(?<id>[^/]+)/chats/delete", request => Found(records, request["id"], r => RemoveMessage((JArray)r["chats"], (string)request.Json["message_id"])));
            server.Map("POST", "/ai/audio-to-text/(?<id>[^/]+)/chats", request => Found(records, request["id"], r =>
            {
                var args = request.Json;
                var message = Ask((JArray)r["chats"], (string)args["message_id"], (string)args["question"], Answer(r["content"] + "\n" + r["paragraph"], (string)args["question"]));
                return new JObject { ["status"] = 200, ["task_id"] = r["task_id"], ["message_id"] = message["message_id"], ["text"] = message["answer"]["text"], ["answer"] = message["answer"] };
            }));
            server.Map("GET", "/ai/audio-to-text/(?<id>[^/]+)/chats", request => Found(records, request["id"], r =>
            {
                var page = Math.Max(1, int.Parse(request.Query("page") ?? "1"));
                var chats = (JArray)r["chats"];
                return new JObject { ["messages"] = new JArray(chats.Skip((page - 1) * PerPage).Take(PerPage)), ["total"] = chats.Count };
            }));
        }

        private void RegisterChatVideo(CloudApiServer server)
        {
            server.Map("POST", "/ai/chat-video/tasks", request =>
            {
                var args = request.Json;
                var media = Media((string)args["uniqid"]);
                if (media == null)
                    return CloudReply.Fail(404, "resource not found");
                return CloudReply.Data(new { task_id = server.StartTask(() =>
                {
                    JArray segments;
                    try
                    {
                        segments = JArray.FromObject(MediaRoutes.Recognize(MediaRoutes.Decode(media.Item2, 1, Rate)));
                    }
                    catch (TaskFailedException e)
                    {
                        return new { state = e.State, result = JsonConvert.SerializeObject(new { status = e.State, message = e.Message }) };
                    }
                    var text = string.Join(" ", segments.Select(s => (string)s["text"]));
                    var id = NewId();
                    conversations[id] = new JObject
                    {
                        ["conversation_id"] = id, ["uniqid"] = args["uniqid"], ["title"] = args["title"], ["created_at"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(),
                        ["meta_list"] = new JArray(new JObject { ["content_srt"] = segments.ToString(Formatting.None), ["polishing_text"] = Summarize(text), ["questions"] = JArray.FromObject(Questions(text)) }),
                        ["messages"] = new JArray(),
                    };
                    return new { state = 1, result = id };
                }) });
            });
            server.Map("GET", "/ai/chat-video/conversations", request => CloudReply.Data(conversations.Values.OrderByDescending(c => (long)c["created_at"]).Select(c =>
            {
                var item = (JObject)c.DeepClone();
                item.Remove("messages");
                return item;
            })));
            server.Map("POST", "/ai/chat-video/conversations/delete", request => Delete(conversations, request.Json["conversation_ids"]));
            server.Map("POST", "/ai/chat-video/messages/delete", request =>
            {
                var id = (string)request.Json["message_id"];
                foreach (var conversation in conversations.Values)
                    RemoveMessage((JArray)conversation["messages"], id);
                return CloudReply.Data(new { message_id = id });
            });
            server.Map("GET", "/ai/chat-video/conversations/(?<id>[^/]+)", request => Found(conversations, request["id"], c =>
                ((JArray)c["messages"]).Count == 0 ? new JObject() : new JObject { ["item"] = new JObject { ["messages"] = c["messages"] } }));
            server.Map("PUT", "/ai/chat-video/conversations/(?<id>[^/]+)", request => Found(conversations, request["id"], c => c["title"] = request.Json["title"]));
            server.Map("POST", "/ai/chat-video/conversations/(?<id>[^/]+)/messages", request => Found(conversations, request["id"], c =>
            {
                var args = request.Json;
                var prompt = (string)args["prompt"] ?? "";
                var meta = c["meta_list"][0];
                var text = string.Join(" ", JArray.Parse((string)meta["content_srt"]).Select(s => (string)s["text"]));
                // The first request of a conversation (type 0, no prompt) is answered with what the video holds.
                var answer = (int?)args["prompt_type"] == 0 && prompt.Length == 0 ? (string)meta["polishing_text"] : Answer(text, prompt);
                return Ask((JArray)c["messages"], null, prompt, answer);
            }));
        }

        private void RegisterVideoTranslation(CloudApiServer server)
        {
            server.Map("GET", "/ai/video-translation/languages", request => CloudReply.Data(Languages.Select(l => new { code = l[0], title = l[1] })));
            server.Map("GET", "/ai/video-translation/equity", request => CloudReply.Data(new { translation_equity = NotPaid, merge_audio_equity = NotPaid, copy_writing_translation_equity = NotPaid }));
            server.Map("POST", "/ai/video-translation/delete", request => Delete(translations, request.Json["task_ids"]));
            server.Map("POST", "/ai/video-translation/progress", request =>
            {
                var ids = request.Json["task_ids"]?.Values<string>() ?? Enumerable.Empty<string>();
                return CloudReply.Data(new
                {
                    items = ids.Where(translations.ContainsKey).Select(id => new { task_id = id, state = translations[id]["state"], progress = translations[id]["progress"], step = translations[id]["step"] }),
                });
            });
            server.Map("POST", "/ai/video-translation/tasks", request =>
            {
                // The video tool sends FileToken, SourceLang, TranslateLang, Voice...; the subtitle tool uniqids_str, from_lang, to_lang.
                var args = request.Json;
                JToken Arg(params string[] names) => names.Select(n => args.GetValue(n, StringComparison.OrdinalIgnoreCase)).FirstOrDefault(v => v != null && v.Type != JTokenType.Null);
                var uniqid = (string)Arg("FileToken", "uniqids_str");
                var media = Media(uniqid);
                if (media == null)
                    return CloudReply.Fail(404, "resource not found");
                var id = NewId();
                var record = translations[id] = new JObject
                {
                    ["task_id"] = id, ["mp_task_id"] = id, ["version"] = 1, ["title"] = Title(uniqid), ["uniqid"] = uniqid, ["vod_url"] = media.Item1,
                    ["origin_lang"] = (string)Arg("SourceLang", "from_lang") ?? "", ["translation_lang"] = (string)Arg("TranslateLang", "to_lang") ?? "en",
                    ["voice"] = (string)Arg("Voice") ?? "", ["volume"] = (int?)Arg("volume") ?? 100, ["audio_type"] = (int?)Arg("audioType") ?? 0,
                    ["speaker_identification"] = (int?)Arg("SpeakerIdentification", "speaker_identification") == 1 ? 1 : 0,
                    ["subtitle_type"] = 0, ["subtitle_changed"] = 0, ["audio_url"] = "", ["bgm_url"] = "", ["created_at"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(),
                };
                return CloudReply.Data(new { task_id = server.StartTask(() => RunTranslation(record)) });
            });
            server.Map("POST", "/ai/video-translation/refresh", request => Found(translations, (string)request.Json["taskid"] ?? "", t => Rerun(t)));
            server.Map("GET", "/ai/video-translation", request => CloudReply.Data(Page(translations.Values, request, "created_at")));
            server.Map("GET", "/ai/video-translation/(?<id>[^/]+)", request => Found(translations, request["id"], t => t));
            server.Map("GET", "/ai/video-translation/(?<id>[^/]+)/associations", request => Found(translations, request["id"], t =>
                new JObject { ["count"] = translations.Values.Count(o => (string)o["uniqid"] == (string)t["uniqid"]) }));
            server.Map("POST", "/ai/video-translation/(?<id>[^/]+)/retry", request => Found(translations, request["id"], t => Rerun(t)));
            server.Map("POST", "/ai/video-translation/(?<id>[^/]+)/subtitle", request => Found(translations, request["id"], t => new JObject
            {
                ["state"] = 1, ["result"] = Translate((string)request.Json["text"], (string)t["translation_lang"]),
            }));
            server.Map("POST", "/ai/video-translation/(?<id>[^/]+)/(?<kind>partial|full)-audio", request => Found(translations, request["id"], t => new JObject
            {
                ["task_id"] = server.StartTask(() =>
                {
                    var tracks = Dub(t);
                    if (request["kind"] == "full")
                        Mix(tracks.Item1, tracks.Item2, 1);
                    return new { state = 1, result = request["kind"] == "full" ? StoreAudio(tracks.Item1, "full.mp3") : t["audio_url"] };
                }),
            }));
            server.Map("PUT", "/ai/video-translation/(?<id>[^/]+)/(?<what>[^/]+)", request => Found(translations, request["id"], t =>
            {
                var args = request.Json;
                switch (request["what"])
                {
                    case "subtitles":
                        t[(int?)args["type"] == 1 ? "translation_subtitles" : "origin_subtitles"] = new JArray((args["SubtitleList"] ?? new JArray()).Select(s => new JObject
                        {
                            ["uuid"] = s["uuid"], ["start"] = s["begin_time"], ["end"] = s["end_time"], ["text"] = s["text"], ["speaker"] = s["speaker"],
                        }));
                        t["subtitle_changed"] = 1;
                        break;
                    case "subtitle-styles": t["subtitle_styles"] = args["style"]; break;
                    case "voice": t["voice"] = args["Voice"] ?? t["voice"]; t["volume"] = args["volume"] ?? t["volume"]; break;
                    case "audio-type": t["audio_type"] = args["audio_type"]; break;
                    case "subtitle-type": t["subtitle_type"] = args["translate_display_type"]; break;
                    case "title": t["title"] = args["title"]; break;
                    default: throw new ArgumentException("unknown setting " + request["what"]);
                }
                return new JObject { ["task_id"] = t["task_id"] };
            }));
        }

        /// <summary>Recognizes the video's speech, translates it and, when a voice is asked for, dubs it.</summary>
        private object RunTranslation(JObject record)
        {
            record["state"] = 2;
            record["step"] = 10;
            record["progress"] = 10;
            try
            {
                var segments = MediaRoutes.Recognize(MediaRoutes.Decode(Get((string)record["vod_url"]), 1, Rate)).Select(JObject.FromObject).ToList();
                string lang = (string)record["translation_lang"], speaker = (int)record["speaker_identification"] == 1 ? "1" : "";
                if (string.IsNullOrEmpty((string)record["origin_lang"]))
                    record["origin_lang"] = Detect(string.Join(" ", segments.Select(s => (string)s["text"])));
                JObject Subtitle(JObject s, string text) => new JObject { ["uuid"] = NewId(), ["start"] = s["start"], ["end"] = s["end"], ["text"] = text, ["speaker"] = speaker };
                record["origin_subtitles"] = new JArray(segments.Select(s => Subtitle(s, (string)s["text"])));
                record["translation_subtitles"] = new JArray(segments.Select(s => Subtitle(s, Translate((string)s["text"], lang))));
                record["speakers"] = speaker == "" ? new JArray()
                    : new JArray(new JObject { ["speaker"] = speaker, ["voice"] = record["voice"], ["volume"] = record["volume"], ["language_local_code"] = lang, ["title"] = "" });
                record["duration"] = segments.Count == 0 ? 0 : (int)segments.Last()["end"] / 1000.0;
                record["step"] = 20;
                if (!string.IsNullOrEmpty((string)record["voice"]))
                    Dub(record);
                record["state"] = 1;
                record["step"] = 30;
                record["progress"] = 100;
                return new { task_id = record["task_id"], mp_task_id = record["task_id"], state = 1 };
            }
            catch (Exception e)
            {
                record["state"] = (e as TaskFailedException)?.State ?? -1;
                throw;
            }
        }

        private JObject Rerun(JObject record)
        {
            server.StartTask(() => RunTranslation(record));
            return new JObject { ["task_id"] = record["task_id"] };
        }

        /// <summary>The dubbing (each translated subtitle spoken at its time) and the background (the original with its speech silenced); both are stored.</summary>
        private Tuple<short[], short[]> Dub(JObject record)
        {
            var background = MediaRoutes.Decode(Get((string)record["vod_url"]), 1, Rate);
            var voice = new short[background.Length];
            foreach (var s in record["origin_subtitles"] ?? new JArray())
                Array.Clear(background, Math.Min((int)s["start"] * (Rate / 1000), background.Length), Math.Max(0, Math.Min((int)s["end"] * (Rate / 1000), background.Length) - (int)s["start"] * (Rate / 1000)));
            foreach (var s in record["translation_subtitles"] ?? new JArray())
            {
                var start = (int)s["start"] * (Rate / 1000);
                if (string.IsNullOrWhiteSpace((string)s["text"]) || start >= voice.Length)
                    continue;
                var volume = (int?)s["volume"] > 0 ? (int)s["volume"] : (int)record["volume"];
                var speech = Speak((string)s["text"], string.IsNullOrEmpty((string)s["voice"]) ? (string)record["voice"] : (string)s["voice"], volume);
                Array.Copy(speech, 0, voice, start, Math.Min(speech.Length, voice.Length - start));
            }
            record["audio_url"] = StoreAudio(voice, "dubbing.mp3");
            record["bgm_url"] = StoreAudio(background, "background.mp3");
            return Tuple.Create(voice, background);
        }

        /// <summary>Splits a text among speakers ("Name: words" lines; others are the narrator's) and gives each a voice.</summary>
        private static object Match(string text)
        {
            var contents = text.Split('\n').Select(l => l.Trim()).Where(l => l.Length > 0).Select(l =>
            {
                var m = Regex.Match(l, @"^([^:：]{1,20})[:：]\s*(.+)$");
                return m.Success ? Tuple.Create(m.Groups[1].Value.Trim(), m.Groups[2].Value) : Tuple.Create("Narrator", l);
            }).ToList();
            var characters = contents.Select(c => c.Item1).Distinct().Select((c, i) => new { Character = c, Voice = MediaRoutes.Voices[i % MediaRoutes.Voices.Length], Volume = 100, Rate = 1.0 }).ToList();
            return new
            {
                language = Detect(text),
                characters,
                contents = contents.Select(c => new { character = c.Item1, voice = characters.First(x => x.Character == c.Item1).Voice, Content = c.Item2 }),
            };
        }

        private static bool IsOriginal(string language) => string.IsNullOrEmpty(language) || language == "origin";

        /// <summary>The translation of a record into the language (the original: its own text), kept with the record once made.</summary>
        private static JObject Translation(JObject record, string language)
        {
            var kept = (JObject)record["translations"];
            if (kept[language ?? ""] is JObject made)
                return made;
            string paragraph = (string)record["paragraph"], summary = (string)record["summary"];
            string To(string text) => IsOriginal(language) ? text : Translate(text, language);
            return (JObject)(kept[language ?? ""] = new JObject
            {
                ["state"] = 1, ["language"] = language, ["content"] = To(paragraph), ["summary"] = To(summary),
                ["bilingual_content"] = IsOriginal(language) ? paragraph : paragraph + "\n" + To(paragraph),
                ["bilingual_summary"] = IsOriginal(language) ? summary : string.Join("\n", (summary ?? "").Split('\n').SelectMany(l => new[] { l, To(l) })),
                ["questions"] = JArray.FromObject(Questions(paragraph)),
            });
        }

        /// <summary>Adds a question and its answer to the messages, or answers an asked one (messageId) again.</summary>
        private static JObject Ask(JArray messages, string messageId, string prompt, string answer)
        {
            var message = messages.OfType<JObject>().FirstOrDefault(m => (string)m["message_id"] == messageId);
            if (message == null)
                messages.Add(message = new JObject { ["message_id"] = NewId(), ["prompt"] = prompt, ["created_at"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds() });
            message["answer"] = new JObject { ["text"] = answer };
            return message;
        }

        private static JObject RemoveMessage(JArray messages, string messageId)
        {
            messages.OfType<JObject>().FirstOrDefault(m => (string)m["message_id"] == messageId)?.Remove();
            return new JObject { ["message_id"] = messageId };
        }

        private static string NewId() => Guid.NewGuid().ToString("N");

        private static string Format(string format) => format == "wav" ? "wav" : "mp3";

        private static string Truncate(string text, int length) => length > 0 && text != null && text.Length > length ? text.Substring(0, length) : text;

        private static CloudReply Found(ConcurrentDictionary<string, JObject> store, string id, Func<JObject, JToken> work)
        {
            if (!store.TryGetValue(id, out var item))
                return CloudReply.Fail(404, "no such record");
            lock (item)
                return CloudReply.Data(work(item));
        }

        private static CloudReply Delete(ConcurrentDictionary<string, JObject> store, JToken ids)
        {
            var removed = (ids?.Values<string>() ?? Enumerable.Empty<string>()).Count(id => store.TryRemove(id, out _));
            return CloudReply.Data(new { count = removed });
        }

        /// <summary>A page (query page, name: part of the title) of the items, newest first.</summary>
        private static object Page(IEnumerable<JObject> items, CloudRequest request, string order)
        {
            var page = Math.Max(1, int.Parse(request.Query("page") ?? "1"));
            var name = request.Query("name") ?? "";
            var found = items.Where(i => ((string)i["title"] ?? "").IndexOf(name, StringComparison.OrdinalIgnoreCase) >= 0).OrderByDescending(i => (long)i[order]).ToList();
            var shown = found.Skip((page - 1) * PerPage).Take(PerPage).ToList();
            return new { items = shown, total_count = found.Count, count = shown.Count, page, per_page = PerPage };
        }

        // Text work

        private static List<string> Sentences(string text) =>
            Regex.Split(text ?? "", @"(?<=[.!?。！？\]])\s+|\n+").Select(s => s.Trim()).Where(s => s.Length > 0).ToList();

        private static string[] Words(string text) => Regex.Matches((text ?? "").ToLowerInvariant(), @"\w{3,}").Cast<Match>().Select(m => m.Value).ToArray();

        /// <summary>The (at most three) sentences whose words are the most frequent in the text, in their order.</summary>
        internal static string Summarize(string text)
        {
            var sentences = Sentences(text);
            var counts = Words(text).GroupBy(w => w).ToDictionary(g => g.Key, g => g.Count());
            var top = sentences.OrderByDescending(s => Words(s).Sum(w => counts[w])).Take(3).ToList();
            return string.Join("\n", sentences.Where(top.Contains).Select(s => "- " + s));
        }

        /// <summary>The (at most two) sentences that share the most words with the question.</summary>
        internal static string Answer(string text, string question)
        {
            var asked = new HashSet<string>(Words(question));
            var best = Sentences(text).Select(s => Tuple.Create(s, Words(s).Distinct().Count(asked.Contains))).Where(t => t.Item2 > 0)
                .OrderByDescending(t => t.Item2).Take(2).Select(t => t.Item1).ToList();
            return best.Count == 0 ? "Nothing in the text is about: " + question : string.Join(" ", best);
        }

        private static List<string> Questions(string text) =>
            Words(text).GroupBy(w => w).OrderByDescending(g => g.Count()).Take(3).Select(g => "What is said about " + g.Key + "?").ToList();

        /// <summary>Each line marked with the target language (no translation model here).</summary>
        internal static string Translate(string text, string language) =>
            string.Join("\n", (text ?? "").Split('\n').Select(l => l.Trim().Length == 0 ? l : "[" + language + "] " + l));

        /// <summary>The language of a text from its script.</summary>
        internal static string Detect(string text)
        {
            text = text ?? "";
            return Regex.IsMatch(text, @"[\u3040-\u30ff]") ? "ja" : Regex.IsMatch(text, @"[\uac00-\ud7af]") ? "ko" : Regex.IsMatch(text, @"[\u4e00-\u9fff]") ? "zh"
                : Regex.IsMatch(text, @"[\u0400-\u04ff]") ? "ru" : "en";
        }

        // Audio work

        /// <summary>An uploaded file (its cloud id): its URL and content, or null.</summary>
        private Tuple<string, byte[]> Media(string uniqid)
        {
            var reply = server.Handle(new CloudRequest("GET", new Uri(server.BaseAddress + "videos/play-url?uniqid=" + Uri.EscapeDataString(uniqid ?? "")), new NameValueCollection(), new byte[0]));
            var url = reply.Code == 200 ? (string)JObject.Parse(Encoding.UTF8.GetString(reply.Body))["data"]["video_url"] : null;
            return url == null ? null : Tuple.Create(url, Get(url));
        }

        /// <summary>The name an uploaded file (its cloud id) was given, from the materials list.</summary>
        private string Title(string uniqid)
        {
            var reply = server.Handle(new CloudRequest("GET", new Uri(server.BaseAddress + "bee-cut/materials?per_page=100000"), new NameValueCollection(), new byte[0]));
            var items = JObject.Parse(Encoding.UTF8.GetString(reply.Body))["data"]?["Items"] ?? new JArray();
            return (string)items.FirstOrDefault(i => (string)i["uniqid"] == uniqid)?["filename"] ?? "";
        }

        /// <summary>What this server serves at the URL.</summary>
        private byte[] Get(string url)
        {
            var reply = server.Handle(new CloudRequest("GET", new Uri(url), new NameValueCollection(), new byte[0]));
            if (reply.Code != 200)
                throw new TaskFailedException(-1, "cannot read " + url);
            return reply.Body;
        }

        /// <summary>The text spoken by MediaRoutes' synthesis (the first voice when none is named), as 16 kHz samples; what its speech route refuses fails the task.</summary>
        private static short[] Speak(string text, string voice, int volume)
        {
            if (string.IsNullOrWhiteSpace(text) || !MediaRoutes.Voices.Contains(string.IsNullOrEmpty(voice) ? MediaRoutes.Voices[0] : voice))
                throw new TaskFailedException(-1, "invalid text, voice, format or sample_rate");
            return MediaRoutes.Synthesize(text, Rate, volume);
        }

        /// <summary>The samples played rate times as fast.</summary>
        private static short[] Faster(short[] samples, double rate)
        {
            if (rate <= 0 || Math.Abs(rate - 1) < 0.01)
                return samples;
            return Enumerable.Range(0, (int)(samples.Length / rate)).Select(i => samples[(int)(i * rate)]).ToArray();
        }

        /// <summary>Adds the second track (at the volume, 0-1) into the first.</summary>
        private static void Mix(short[] track, short[] other, double volume)
        {
            for (var i = 0; i < Math.Min(track.Length, other.Length); i++)
                track[i] = (short)Math.Max(short.MinValue, Math.Min(short.MaxValue, track[i] + other[i] * volume));
        }

        private JObject Result(short[] samples, string fileName) => new JObject
        {
            ["file"] = StoreAudio(samples, fileName), ["filename"] = fileName, ["file_extension"] = Path.GetExtension(fileName).TrimStart('.'),
            ["file_size"] = samples.Length * 2, ["duration"] = samples.Length / (double)Rate,
        };

        /// <summary>Encodes 16 kHz mono samples (the file name's extension: mp3 or wav) and stores them.</summary>
        private string StoreAudio(short[] samples, string fileName)
        {
            return server.Store(MediaRoutes.Encode(samples, 1, Rate, Path.GetExtension(fileName).TrimStart('.')), fileName);
        }
    }
}
