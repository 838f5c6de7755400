using System;
using System.Collections.Concurrent;
using System.Collections.Specialized;
using System.IO;
using System.Linq;

namespace Zenvitor.Utils.VideoGrabber.Utilities
{
    /// <summary>
    /// Decides which of the responses the browsers see is a media stream that can be downloaded,
    /// and tells the host of each one once, through DetectedHttp: (page title, URL, request
    /// headers, response headers), the request headers holding the Referer to fetch it with.
    /// </summary>
    public static class DetectedHttpService
    {
        private static readonly string[] MediaExtensions =
        {
            ".mp4", ".m4v", ".webm", ".flv", ".f4v", ".mkv", ".mov", ".avi", ".wmv", ".asf", ".3gp", ".mpg", ".mpeg",
            ".m3u8", ".mpd", ".mp3", ".m4a", ".aac", ".ogg", ".oga", ".opus", ".wav", ".wma", ".flac",
        };

        private static readonly string[] PlaylistTypes =
        {
            "application/vnd.apple.mpegurl", "application/x-mpegurl", "audio/mpegurl", "audio/x-mpegurl", "application/dash+xml",
        };

        /// <summary>Pieces of a stream whose playlist is listed instead.</summary>
        private static readonly string[] SegmentExtensions = { ".ts", ".m4s" };

        private static readonly string[] UntypedContent = { "", "application/octet-stream", "binary/octet-stream" };

        private static readonly ConcurrentDictionary<string, object> Detected = new ConcurrentDictionary<string, object>();

        public static event EventHandler<DataEventArgs<Tuple<string, string, NameValueCollection, NameValueCollection>>> DetectedHttp;

        /// <summary>What the browsers' handlers report every response to.</summary>
        internal static EventHandler<DataEventArgs<Tuple<object, string, NameValueCollection, NameValueCollection>>> Producer { get; } = OnProduced;

        /// <summary>
        /// True for a response typed as video, audio or a stream playlist, or an untyped one whose
        /// path or attachment name ends in a media extension.
        /// </summary>
        internal static bool IsMedia(string url, NameValueCollection responseHeaders)
        {
            if (!Uri.TryCreate(url, UriKind.Absolute, out var uri))
            {
                return false;
            }
            var extension = Path.GetExtension(uri.AbsolutePath).ToLowerInvariant();
            if (SegmentExtensions.Contains(extension))
            {
                return false;
            }
            var type = (responseHeaders?["Content-Type"] ?? "").Split(';')[0].Trim().ToLowerInvariant();
            if (type.StartsWith("video/") || type.StartsWith("audio/") || PlaylistTypes.Contains(type))
            {
                return true;
            }
            if (!UntypedContent.Contains(type))
            {
                return false;
            }
            var disposition = responseHeaders?["Content-Disposition"] ?? "";
            var name = disposition.Split(';').Select(s => s.Trim())
                .Where(s => s.StartsWith("filename", StringComparison.OrdinalIgnoreCase))
                .Select(s => s.Substring(s.IndexOf('=') + 1).Trim('"', ' '))
                .FirstOrDefault();
            return MediaExtensions.Contains(Path.GetExtension(name ?? uri.AbsolutePath).ToLowerInvariant());
        }

        private static void OnProduced(object sender, DataEventArgs<Tuple<object, string, NameValueCollection, NameValueCollection>> e)
        {
            var url = e.Data.Item2;
            if (!IsMedia(url, e.Data.Item4))
            {
                return;
            }
            // Players fetch a stream in ranges: each URL is told once.
            if (Detected.TryAdd(new Uri(url).GetLeftPart(UriPartial.Query), null))
            {
                var title = (e.Data.Item1 as Tuple<string, NameValueCollection, NameValueCollection>)?.Item1;
                DetectedHttp.Raise(sender, DataEventArgs.Create(Tuple.Create(title, url, e.Data.Item3, e.Data.Item4)));
            }
        }
    }
}
