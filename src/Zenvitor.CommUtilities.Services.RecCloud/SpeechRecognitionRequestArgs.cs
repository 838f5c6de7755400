/*
 * Input for a speech recognition request: a file path and a language set through the constructor,
 * plus the recognition type, a word count and the return form.
 */
namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public class SpeechRecognitionRequestArgs
    {
        public enum TypeEnum
        {
            Normal,
            Subtitle,
            SubtitleMoreLanguage,
            SubtitleFast
        }

        public enum ReturnEnum
        {
            Text,
            File
        }

        public SpeechRecognitionRequestArgs(string filePath, string language)
        {
            this.FilePath = filePath;
            this.Language = language;
        }

        public string FilePath { get; set; }

        public string Language { get; set; }

        /// <summary>
        /// Defaults to SubtitleMoreLanguage.
        /// </summary>
        public TypeEnum Type { get; set; } = TypeEnum.SubtitleMoreLanguage;

        public int Words { get; set; }

        /// <summary>
        /// Defaults to Text, the first member of ReturnEnum.
        /// </summary>
        public ReturnEnum ReturnType { get; set; }
    }
}
