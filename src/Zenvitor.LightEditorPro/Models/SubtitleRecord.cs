/*
 * Describes one subtitle item for a list. DisplayName, Duration and Thumbnail raise change
 * notifications, and Thumbnail is skipped by Json.NET, so a record read back from JSON has no
 * thumbnail.
 */
using System.Windows.Media;
using Zenvitor.Media.Editing;
using Newtonsoft.Json;

namespace Zenvitor.LightEditorPro.Models
{
    public class SubtitleRecord : NotifyModelBase
    {
        string displayName = "";
        public string DisplayName { get { return displayName; } set { Set(() => DisplayName, ref displayName, value); } }
        double duration;
        public string CurrnetLang { get; set; } = "";
        public double Duration { get { return duration; } set { Set(() => Duration, ref duration, value); } }
        ImageSource thumbnail;
        [JsonIgnore]
        public ImageSource Thumbnail { get { return thumbnail; } set { Set(() => Thumbnail, ref thumbnail, value); } }
        public string FilePath { get; set; }
        public string CreateTimeStr { get; set; } = "";
    }
}
