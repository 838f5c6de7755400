// Stand-in for the web pages that 009 Zenvitor.Utils.VideoGrabber's browsers open: the detector's
// start page (GET /detecting?lang=xx), the portal's library page (GET /library?lang=xx, which
// shows each file the server holds under /files/ as a player), and a small site to browse
// (/sample/): a page with a video, a page with none, and the clip itself.
using System;
using System.IO;
using System.Linq;
using System.Net;

namespace CloudApiServer
{
    public class VideoGrabberRoutes : ICloudRoutes
    {
        /// <summary>The head of an MP4 file: the clip is a placeholder of that type.</summary>
        private static readonly byte[] Clip = { 0, 0, 0, 24, (byte)'f', (byte)'t', (byte)'y', (byte)'p', (byte)'i', (byte)'s', (byte)'o', (byte)'m', 0, 0, 2, 0, (byte)'i', (byte)'s', (byte)'o', (byte)'m', (byte)'m', (byte)'p', (byte)'4', (byte)'1' };

        public void Register(CloudApiServer server)
        {
            server.Map("GET", "/detecting", request => Page("Detector (" + request.Query("lang") + ")",
                "<a href=\"/sample/video.html\">A page with a video</a> <a href=\"/sample/text.html\">A page without</a>"));
            server.Map("GET", "/library", request =>
            {
                var files = Directory.GetFiles(server.StoreFolder, "*", SearchOption.AllDirectories)
                    .Select(path => server.BaseAddress + "files/" + Path.GetFileName(Path.GetDirectoryName(path)) + "/" + Uri.EscapeDataString(Path.GetFileName(path)))
                    .Select(url => "<li><video controls src=\"" + WebUtility.HtmlEncode(url) + "\"></video></li>");
                return Page("Library (" + request.Query("lang") + ")", "<ul>" + string.Concat(files) + "</ul>");
            });
            server.Map("GET", "/sample/video.html", request => Page("A page with a video",
                "<img src=\"/sample/logo.png\"><video controls poster=\"/sample/logo.png\"><source src=\"/sample/clip.mp4\" type=\"video/mp4\"></video>"));
            server.Map("GET", "/sample/text.html", request => Page("A page without video", "<img src=\"/sample/logo.png\"><p>Text only.</p>"));
            server.Map("GET", "/sample/logo.png", request => CloudReply.Bytes(new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G' }, "image/png"));
            server.Map("GET", "/sample/clip.mp4", request => CloudReply.Bytes(Clip, "video/mp4"));
        }

        private static CloudReply Page(string title, string body) => CloudReply.Text(
            "<!DOCTYPE html><html><head><meta charset=\"utf-8\"><title>" + WebUtility.HtmlEncode(title) + "</title></head><body>" + body + "</body></html>",
            "text/html; charset=utf-8");
    }
}
