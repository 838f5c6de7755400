/*
 * Holds one subtitle segment deserialized from a video's content_srt JSON: speaker, text, integer
 * start and end.
 */
namespace Zenvitor.LightEditorPro.Models.ChatVideoModel
{
    public class JsonParsingData
    {
        public int end { get; set; }
        public string speaker { get; set; }
        public int start { get; set; }
        public string text { get; set; }
    }
}
