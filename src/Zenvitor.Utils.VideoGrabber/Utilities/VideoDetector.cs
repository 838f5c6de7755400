using System.Text.RegularExpressions;

namespace Zenvitor.Net.Video
{
    /// <summary>
    /// Reads what the rtmpsrv.exe sniffer prints for each RTMP connection it sees: an rtmpdump
    /// command line such as <c>rtmpdump -r "rtmp://host/app/stream" -a "app" -y "stream" -o out.flv</c>.
    /// </summary>
    public static class VideoDetector
    {
        private static readonly Regex RtmpUrlRegex = new Regex(
            @"(?:^|\s)(?:-r|--rtmp)\s+(?:""(?<url>[^""]+)""|(?<url>\S+))",
            RegexOptions.IgnoreCase | RegexOptions.ExplicitCapture | RegexOptions.Compiled);

        /// <summary>The stream URL (the -r argument) of an rtmpdump line, or null when it has none.</summary>
        public static string FilterRtmpTraffic(string line)
        {
            if (string.IsNullOrWhiteSpace(line))
            {
                return null;
            }
            var match = RtmpUrlRegex.Match(line);
            return match.Success ? match.Groups["url"].Value.Trim() : null;
        }
    }
}
