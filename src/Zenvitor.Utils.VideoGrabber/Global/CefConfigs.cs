namespace Zenvitor.Utils.VideoGrabber.Global
{
    /// <summary>
    /// Browser settings shared by every page. UserAgent, when set, replaces the browser's own
    /// User-Agent on every request but the vendor's and portal's own hosts.
    /// </summary>
    public static class CefConfigs
    {
        public static string UserAgent { get; set; }
    }
}
