using Zenvitor.Utils.VideoGrabber.Properties;

namespace Zenvitor.Utils.VideoGrabber.Utilities
{
    /// <summary>
    /// The scripts run in the frames of the sites whose media the response headers do not show.
    /// </summary>
    internal static class InjectScriptService
    {
        public static string ScriptYoutube => Resource.InjectScriptYouTube;

        public static string ScriptVimeo => Resource.InjectScriptVimeo;

        public static string ScriptCCTalk => Resource.InjectScriptCCtalk;
    }
}
