// Stand-in for the data types of the RecCloud web-service client library (not served): the
// replies and requests of its AI services (speech, summary, translation, chat, dubbing), with
// the members the light editor (012) reads and writes. Fields keep the services' snake_case
// JSON names; the capitalised ones are state of the editor's lists.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace RecCloud.WebServer.Model
{
    /// <summary>Raises PropertyChanged for the members lists bind to.</summary>
    public abstract class ModelBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void Set<T>(ref T field, T value, [CallerMemberName] string name = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value)) return;
            field = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }

    public enum TaskState { Success, Fail, Exception }
    public enum RetCode { AnalysisFailed = -1, DataIsNull = -2 }
    public enum SubtitlePreviewType { None, OriginalSubtitle, TranslatedSubtitle, Bilingual }
    /// <summary>Which subtitles an update carries: the original (0) or the translation (1).</summary>
    public static class SubtitleType
    {
        public const int Origin = 0;
        public const int Translation = 1;
    }

    /// <summary>The reply of a service call: status 200 is success.</summary>
    public class ApiResult<T>
    {
        public int status { get; set; }
        public string message { get; set; }
        public T data { get; set; }
    }

    public class TranslateLangInfo
    {
        [JsonProperty("code")] public string Code { get; set; }
        [JsonProperty("title")] public string Title { get; set; }
    }

    public class ChatAnswerText
    {
        public string text { get; set; }
    }

    /// <summary>The full answer of a chat request (its text also streamed to OnCharacterReceived).</summary>
    public class ChatAnswer
    {
        public int status { get; set; }
        public string task_id { get; set; }
        public string text { get; set; }
        public string message_id { get; set; }
        public ChatAnswerText answer { get; set; } = new ChatAnswerText();
    }

    /// <summary>A video translation of the history list.</summary>
    public class TranslateRecord : ModelBase
    {
        private bool isSelected;
        private int progress;
        private string titleValue;

        [JsonProperty("task_id")] public string TaskId { get; set; }
        [JsonProperty("title")] public string Title { get => titleValue; set => Set(ref titleValue, value); }
        [JsonProperty("duration")] public double Duration { get; set; }
        [JsonProperty("state")] public int State { get; set; }
        [JsonProperty("step")] public int Step { get; set; }
        [JsonProperty("version")] public int Version { get; set; }
        public int speaker_identification { get; set; }
        [JsonProperty("progress")] public int Progress { get => progress; set => Set(ref progress, value); }
        public bool IsSelected { get => isSelected; set => Set(ref isSelected, value); }
    }

    public class TranslateRecordDataPara
    {
        public List<TranslateRecord> items { get; set; } = new List<TranslateRecord>();
        public int total_count { get; set; }
    }

    public class SubtitleDataPara
    {
        public string uuid { get; set; }
        public long start { get; set; }
        public long end { get; set; }
        public string text { get; set; }
        public string speaker { get; set; }
        public string voice { get; set; }
        public int volume { get; set; }
        public double rate { get; set; }
        public string language_local_code { get; set; }
    }

    public class SubtitleStylePara
    {
        public int font_size { get; set; }
        public string font_color { get; set; }
        public bool font_bold { get; set; }
        public bool font_italic { get; set; }
        public bool font_underline { get; set; }
        public int letter_spacing { get; set; }
        public bool enable_stroke { get; set; }
        public string stroke_color { get; set; }
        public int stroke_width { get; set; }
        public bool enable_bg { get; set; }
        public string backcolor { get; set; }
        public int alignment { get; set; }
        public double vertical_position { get; set; }
    }

    public class SpeakerPara
    {
        public string speaker { get; set; }
        public string voice { get; set; }
        public int volume { get; set; }
        public string language_local_code { get; set; }
        public string title { get; set; }
    }

    /// <summary>A video translation task and its result.</summary>
    public class VideoTranslateData
    {
        public string task_id { get; set; }
        public string mp_task_id { get; set; }
        public int? version { get; set; }
        public string title { get; set; }
        public double duration { get; set; }
        public string vod_url { get; set; }
        public string audio_url { get; set; }
        public string bgm_url { get; set; }
        public int audio_type { get; set; }
        public string origin_lang { get; set; }
        public string translation_lang { get; set; }
        public string voice { get; set; }
        public int volume { get; set; }
        public int speaker_identification { get; set; }
        public int subtitle_type { get; set; }
        public int subtitle_changed { get; set; }
        public List<SubtitleDataPara> origin_subtitles { get; set; } = new List<SubtitleDataPara>();
        public List<SubtitleDataPara> translation_subtitles { get; set; } = new List<SubtitleDataPara>();
        public List<SpeakerPara> speakers { get; set; } = new List<SpeakerPara>();
        public SubtitleStylePara subtitle_styles { get; set; }
    }

    /// <summary>The result of a task: its state (1 done) and its data.</summary>
    public class TranslateResultData
    {
        public int state { get; set; }
        public int progress { get; set; }
        public string task_id { get; set; }
        public string result { get; set; }
        public string text { get; set; }
        public string step { get; set; }
    }

    /// <summary>The progress of several tasks.</summary>
    public class TranslateProgressData
    {
        public List<TranslateResultData> items { get; set; } = new List<TranslateResultData>();
    }

    public class Equity
    {
        public int limit { get; set; }
        public int used { get; set; }
        public int price { get; set; }
        public int limit_word_count { get; set; }
        public int limit_duration { get; set; }
    }

    public class TranslationEquityData
    {
        public Equity translation_equity { get; set; } = new Equity();
        public Equity merge_audio_equity { get; set; } = new Equity();
        public Equity copy_writing_translation_equity { get; set; } = new Equity();
    }

    /// <summary>What speech-to-text costs and what the account has left.</summary>
    public class AudioToTextEquity
    {
        public int Limit { get; set; }
        public int Used { get; set; }
        public int Price { get; set; }
        public double limit_duration { get; set; }
    }

    /// <summary>A speech-to-text task: its list of records (history) or one record.</summary>
    public class AudioToTextResult
    {
        public List<AudioToTextItem> items { get; set; } = new List<AudioToTextItem>();
        public int total_count { get; set; }
        public int count { get; set; }
        public int page { get; set; }
        public int per_page { get; set; }
        public AudioToTextResult data { get; set; }

        public class AudioToTextItem : ModelBase
        {
            private string titleValue;
            private bool pogressVisibility;

            public string id { get; set; }
            public string task_id { get; set; }
            public string title { get => titleValue; set => Set(ref titleValue, value); }
            public string lastTitle { get; set; }
            public int duration { get; set; }
            public long updated_at { get; set; }
            public int state { get; set; }
            public string url { get; set; }
            public string cover { get; set; }
            public string source_language { get; set; }
            public string summary { get; set; }
            public JToken content { get; set; }
            public JToken paragraph { get; set; }
            [JsonIgnore] public bool PogressVisibility { get => pogressVisibility; set => Set(ref pogressVisibility, value); }
        }
    }
}

namespace RecCloud.WebServer.Model.SunmmaryResult
{
    using RecCloud.WebServer.Model;

    /// <summary>The summary of a speech-to-text record.</summary>
    public class SunmmaryResult
    {
        public int state { get; set; }
        public SunmmaryResultData data { get; set; }

        public class SunmmaryResultData
        {
            public int state { get; set; }
            public string content { get; set; }
            public string summary { get; set; }
            public string paragraph { get; set; }
            public SunmmaryResultTranslation translation { get; set; }
        }
    }

    /// <summary>A summary in another language, with the questions it suggests.</summary>
    public class SunmmaryTranslationData
    {
        public int state { get; set; }
        public string language { get; set; }
        public string content { get; set; }
        public string summary { get; set; }
        public string bilingual_content { get; set; }
        public string bilingual_summary { get; set; }
        public List<string> questions { get; set; } = new List<string>();
    }

    /// <summary>The translations of a summary and which is shown.</summary>
    public class SunmmaryResultTranslation
    {
        public List<string> languages { get; set; } = new List<string>();
        public string selected_language { get; set; }
        public int selected_type { get; set; }
    }
}

namespace RecCloud.WebServer.Model.ChatVideo
{
    using RecCloud.WebServer.Model;

    /// <summary>A conversation about a video.</summary>
    public class ChatVideoItem : ModelBase
    {
        private string titleValue;

        public string conversation_id { get; set; }
        public string uniqid { get; set; }
        public string title { get => titleValue; set => Set(ref titleValue, value); }
        public string lastTitle { get; set; }
        public List<MetaItem> meta_list { get; set; } = new List<MetaItem>();
    }

    /// <summary>What the analysis found in the video: its subtitles (SRT JSON), polished text and suggested questions.</summary>
    public class MetaItem
    {
        public string content_srt { get; set; }
        public string polishing_text { get; set; }
        public List<string> questions { get; set; }
    }

    /// <summary>A question and its answer.</summary>
    public class Message
    {
        public string message_id { get; set; }
        public string task_id { get; set; }
        public string prompt { get; set; }
        public ChatAnswerText answer { get; set; }
        public int created_at { get; set; }
    }

    public class ChatHistoryData
    {
        public List<Message> messages { get; set; } = new List<Message>();
        public int total { get; set; }
        public ChatHistoryData item { get; set; }
    }

    public class ChatHistoryResult
    {
        public int status { get; set; }
        public ChatHistoryData data { get; set; }
    }

    public class ApiResponse
    {
        public int status { get; set; }
        public string message { get; set; }
        public JToken data { get; set; }
    }
}

namespace RecCloud.WebServer.Model.AITextToVoice
{
    using RecCloud.WebServer.Model;

    /// <summary>A voice of the speech service.</summary>
    public class VoicesItem : ModelBase
    {
        private bool itemAuditionIsPlay;
        private int favoriteValue;

        public string id { get; set; }
        public string voice { get; set; }
        public string title { get; set; }
        public string url { get; set; }
        public string icon { get; set; }
        public string voice_tag { get; set; }
        public string language { get; set; }
        public string gender { get; set; }
        public int favorite { get => favoriteValue; set => Set(ref favoriteValue, value); }
        [JsonIgnore] public bool ItemAuditionIsPlay { get => itemAuditionIsPlay; set => Set(ref itemAuditionIsPlay, value); }
    }

    public class VoicesData
    {
        public List<VoicesItem> items { get; set; } = new List<VoicesItem>();
    }

    public class SoundCategoriesData
    {
        public List<string> categories { get; set; }
    }

    /// <summary>A background music of a synthesis.</summary>
    public class BackgroundMusic : ModelBase
    {
        private double itemVolume = 50;
        private string selectedText;

        public enum BackgroundMusicType { AvailableMusic, UploadMusic, NoMusic, userMusic = UploadMusic, noneMusic = NoMusic, Local = UploadMusic, file = UploadMusic, None = NoMusic, none = NoMusic }

        public int id { get; set; }
        public string title { get; set; }
        public string url { get; set; }
        public string oss_uri { get; set; }
        public int duration { get; set; }
        public BackgroundMusicType MusicType { get; set; } = BackgroundMusicType.AvailableMusic;
        public double ItemVolume { get => itemVolume; set => Set(ref itemVolume, value); }
        [JsonIgnore] public string SelectedText { get => selectedText; set => Set(ref selectedText, value); }
    }

    public class BackgroundMusicParams
    {
        public string Title { get; set; }
        public string Url { get; set; }
        public double Volume { get; set; }
    }

    /// <summary>A speaker of a multi-speaker text: its voice and delivery.</summary>
    public class CharacterItem : ModelBase
    {
        private string character;
        private string voice;

        public string Character { get => character; set => Set(ref character, value); }
        public string Voice { get => voice; set => Set(ref voice, value); }
        public int Volume { get; set; } = 50;
        public double Rate { get; set; } = 1;
        public string language { get; set; }
        public string role { get; set; }
        public string style { get; set; }
        public string type { get; set; }
        [JsonProperty("break")] public int _break { get; set; }
    }

    /// <summary>A line of a multi-speaker text and who says it.</summary>
    public class ContentItem : ModelBase
    {
        private string content;
        private CharacterItem mapCharacter;
        private bool addIsEnabled = true;
        private bool mergeIsEnabled = true;

        public string character { get; set; }
        public string voice { get; set; }
        public string Content { get => content; set => Set(ref content, value); }
        [JsonIgnore] public CharacterItem MapCharacter { get => mapCharacter; set => Set(ref mapCharacter, value); }
        [JsonIgnore] public bool AddIsEnabled { get => addIsEnabled; set => Set(ref addIsEnabled, value); }
        [JsonIgnore] public bool MergeIsEnabled { get => mergeIsEnabled; set => Set(ref mergeIsEnabled, value); }
    }

    /// <summary>A multi-speaker synthesis request.</summary>
    public class Synthesis
    {
        public string task_id { get; set; }
        public string app_lang { get; set; }
        public string format { get; set; } = "mp3";
        public BackgroundMusicParams background_music { get; set; }
        public ObservableCollection<CharacterItem> characters { get; set; } = new ObservableCollection<CharacterItem>();
        public ObservableCollection<ContentItem> contents { get; set; } = new ObservableCollection<ContentItem>();
    }

    /// <summary>A synthesis to run, cut at truncation_at characters for a trial.</summary>
    public class SynthesisTask : Synthesis
    {
        public SynthesisTask()
        {
        }

        public SynthesisTask(Synthesis synthesis)
        {
            task_id = synthesis.task_id;
            app_lang = synthesis.app_lang;
            format = synthesis.format;
            background_music = synthesis.background_music;
            characters = synthesis.characters;
            contents = synthesis.contents;
        }

        public int truncation_at { get; set; }
    }

    /// <summary>The result of a speech task: state 1 done, file the audio.</summary>
    public class SpeechDataBase
    {
        public string task_id { get; set; }
        public int state { get; set; }
        public int progress { get; set; }
        public string file { get; set; }
        public string filename { get; set; }
        public string file_extension { get; set; }
        public long file_size { get; set; }
        public double duration { get; set; }
        public List<string> prohibited_words { get; set; } = new List<string>();
    }

    public class SpeechMultipleData : SpeechDataBase
    {
        public string language { get; set; }
        public BackgroundMusic background_music { get; set; }
        public List<CharacterItem> characters { get; set; } = new List<CharacterItem>();
        public List<ContentItem> contents { get; set; } = new List<ContentItem>();
    }

    public class SpeechResult<T>
    {
        public int status { get; set; }
        public string message { get; set; }
        public T data { get; set; }
    }

    /// <summary>A multi-speaker text of the history list.</summary>
    public class ItemHistoryData : ModelBase
    {
        private bool isSelected;
        private string titleValue;

        public string id { get; set; }
        public string task_id { get; set; }
        public string title { get => titleValue; set => Set(ref titleValue, value); }
        public string lastTitle { get; set; }
        public string url { get; set; }
        public long created_at { get; set; }
        public long updated_at { get; set; }
        public bool IsSelected { get => isSelected; set => Set(ref isSelected, value); }
    }

    public class HistoryData
    {
        public List<ItemHistoryData> items { get; set; } = new List<ItemHistoryData>();
        public int page { get; set; }
        public int per_page { get; set; }
        public int total_count { get; set; }
    }

    public class LanguageItem
    {
        public string language_tag { get; set; }
        public string language_name { get; set; }
        public bool IsAIRecognition { get; set; }
    }

    public class EquityData
    {
        public Equity equity { get; set; } = new Equity();
    }

    public class LanguageData
    {
        public List<LanguageItem> language_list { get; set; }
    }

    public class RandomData
    {
        public string keyword { get; set; }
        public int index { get; set; }
    }

    public class RandomStoryData
    {
        public string story { get; set; }
        public int index { get; set; }
    }

    /// <summary>A translated text (state 1 done).</summary>
    public class TranslationContent
    {
        public int state { get; set; }
        public string content { get; set; }
    }

    /// <summary>A translation reply; as a string, the translated text (null when there is none).</summary>
    public class TranslationResult : SpeechResult<TranslationContent>
    {
        public static implicit operator string(TranslationResult result)
        {
            return result?.data?.content;
        }
    }

    public class HelpWriteRequestResult
    {
        public int status { get; set; }
        public ChatAnswerText Answer { get; set; } = new ChatAnswerText();
        public string StatusMessage { get; set; }
    }
}

namespace RecCloud.WebServer.Exceptions
{
    /// <summary>A failed service call: ErrorCode is the reply's status (or "-1" when there was no reply).</summary>
    public class WebServerException : System.Exception
    {
        public WebServerException(string errorCode, string message) : base(message)
        {
            ErrorCode = errorCode;
            Data["error_code"] = errorCode;
        }

        public int Code => int.TryParse(ErrorCode, out var code) ? code : -1;

        public string ErrorCode { get; private set; }
    }
}
