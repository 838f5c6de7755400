// Stand-in for the cloud video library that 021 Zenvitor.CommUtilities.Services.RecCloud calls:
// the portal gateway (.../app/portal/v2: upload tokens and their OSS callback, duplicate look-up
// by hash, video info, play URLs, playlists, cloud recognition tasks, materials) and the tech
// gateway's edit uploads (/tech/authorizations/oss, needing an X-API-KEY, and /editor/video-info).
// Accounts are a sign-in service and are not rebuilt: a user's account answers "not logged in".
// A bearer token stands for one account: the look-up by hash finds only that account's videos; an
// upload token is refused to a request without one. Each user may store
// StorageQuota bytes; an upload past it gets status 19100.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Web;
using Newtonsoft.Json.Linq;

namespace CloudApiServer
{
    public class RecCloudRoutes : ICloudRoutes
    {
        /// <summary>Bytes each user may store.</summary>
        public static long StorageQuota = 10L << 30;

        private readonly ConcurrentDictionary<string, JObject> videos = new ConcurrentDictionary<string, JObject>();
        private readonly ConcurrentDictionary<string, JObject> playlists = new ConcurrentDictionary<string, JObject>();
        private readonly ConcurrentDictionary<string, JToken> editorResources = new ConcurrentDictionary<string, JToken>();

        public void Register(CloudApiServer server)
        {
            server.Map("POST", "/tech/authorizations/oss", request =>
            {
                if (string.IsNullOrEmpty(request.Header("X-API-KEY")))
                    return CloudReply.Fail(401, "invalid api key");
                var args = request.Json;
                return CloudReply.Data(OssRoutes.Token(args["filenames"].Values<string>(), server.BaseAddress + "tech/oss/callback",
                    "filename=${filename}&object=${object}&size=${size}&mimeType=${mimeType}&task_type=" + args["task_type"]));
            });
            server.Map("POST", "/authorizations/oss", request =>
            {
                string account = Account(request);
                return string.IsNullOrEmpty(account) ? CloudReply.Fail(401, "not logged in") : CloudReply.Data(OssRoutes.Token(request.Json["filenames"].Values<string>(),
                    server.BaseAddress + "app/portal/v2/oss/callback", "filename=${filename}&x:user_id=${user_id}&object=${object}&size=${size}&mimeType=${mimeType}"
                    + "&account=" + HttpUtility.UrlEncode(account)));
            });
            server.Map("POST", "/tech/oss/callback", request =>
            {
                var form = HttpUtility.ParseQueryString(request.Text);
                var name = HttpUtility.UrlDecode(form["filename"]);
                return CloudReply.Data(new
                {
                    resource_id = Guid.NewGuid().ToString("N"),
                    file_name = name,
                    filename = name,
                    size = long.Parse(form["size"]),
                    type = form["mimeType"],
                    url = server.BaseAddress + OssRoutes.Bucket + "/" + form["object"],
                });
            });
            server.Map("POST", "/oss/callback", request =>
            {
                var form = HttpUtility.ParseQueryString(request.Text);
                var user = form["x:user_id"] ?? "";
                var size = long.Parse(form["size"]);
                if (videos.Values.Where(v => (string)v["user_id"] == user).Sum(v => (long)v["size"]) + size > StorageQuota)
                    return CloudReply.Envelope(19100, "storage inadequate", null);
                var uniqid = Guid.NewGuid().ToString("N");
                var video = videos[uniqid] = new JObject
                {
                    ["resource_id"] = Guid.NewGuid().ToString("N"),
                    ["uniqid"] = uniqid,
                    ["url"] = server.BaseAddress + OssRoutes.Bucket + "/" + form["object"],
                    ["uri"] = "oss://" + OssRoutes.Bucket + "/" + form["object"],
                    ["filename"] = HttpUtility.UrlDecode(form["filename"]),
                    ["title"] = Path.GetFileNameWithoutExtension(HttpUtility.UrlDecode(form["filename"])),
                    ["size"] = size,
                    ["duration"] = 0,
                    ["cover_url"] = "",
                    ["type"] = 1,
                    ["user_id"] = user,
                    ["account"] = form["account"],
                    ["hash"] = form["x:file_md5"],
                    ["created_at"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds(),
                };
                return CloudReply.Data(video);
            });
            server.Map("POST", "/storage/resources", request =>
            {
                var hash = (string)request.Json["hash"];
                var account = Account(request);
                var video = videos.Values.FirstOrDefault(v => !string.IsNullOrEmpty(hash) && account != null && (string)v["hash"] == hash && (string)v["account"] == account);
                return video == null ? CloudReply.Fail(404, "resource not found")
                    : CloudReply.Data(new { video_url = video["url"], hash, resource_id = video["resource_id"], uniq_id = video["uniqid"] });
            });
            server.Map("PUT", "/videos/(?<uniqid>[^/]+)", request =>
            {
                if (!videos.TryGetValue(request["uniqid"], out var video))
                    return CloudReply.Fail(404, "video not found");
                var edit = request.Json;
                foreach (var field in new[] { "title", "description", "permission" })
                    if (edit[field] != null)
                        video[field] = edit[field];
                foreach (var id in edit["playlist_uniqids"]?.Values<string>() ?? Enumerable.Empty<string>())
                    if (playlists.TryGetValue(id, out var playlist))
                        lock (playlist)
                            ((JArray)playlist["videos"]).Add(video["uniqid"]);
                return CloudReply.Data(new
                {
                    category = new { id = "0", title = "uncategorized" }, uniq_id = video["uniqid"], title = video["title"], description = video["description"], size = video["size"],
                    created_at = video["created_at"], status = 1, permission = video["permission"] ?? 2, duration = video["duration"],
                    cover = video["cover_url"], video_open_url = video["url"],
                });
            });
            server.Map("GET", "/videos/play-url", request => videos.TryGetValue(request.Query("uniqid") ?? "", out var video)
                ? CloudReply.Data(new { video_url = video["url"] }) : CloudReply.Fail(404, "video not found"));
            server.Map("GET", "/videos/(?<uniqid>[^/]+)/exists", request => CloudReply.Data(videos.ContainsKey(request["uniqid"]) ? "1" : "0"));
            server.Map("GET", "/users/(?<uid>[^/]*)", request => CloudReply.Fail(401, "not logged in"));
            server.Map("POST", "/playlists/(?<id>[^/]+)/videos", request =>
            {
                if (!playlists.TryGetValue(request["id"], out var playlist))
                    return CloudReply.Fail(404, "playlist not found");
                lock (playlist)
                {
                    foreach (var id in request.Json["video_uniqids"].Values<string>().Where(videos.ContainsKey))
                        ((JArray)playlist["videos"]).Add(id);
                    return CloudReply.Data(playlist);
                }
            });
            server.Map("POST", "/playlists", request =>
            {
                var args = request.Json;
                var id = Guid.NewGuid().ToString("N");
                return CloudReply.Data(playlists[id] = new JObject
                {
                    ["uniq_id"] = id, ["title"] = args["title"], ["description"] = args["description"], ["permission"] = args["permission"],
                    ["open_url"] = server.BaseAddress + "app/portal/v2/playlists/" + id, ["videos"] = new JArray(),
                });
            });
            server.Map("POST", "/editor/video-info", request =>
            {
                var args = request.Json;
                var id = (string)args["resource_id"];
                if (string.IsNullOrEmpty(id))
                    return CloudReply.Fail(400, "resource_id is required");
                editorResources[id] = args["video_info"];
                return CloudReply.Data(new { resource_id = id });
            });
            server.Map("POST", "/ai/recognition", request =>
            {
                var uri = new Uri((string)request.Json["url"]);
                var path = OssRoutes.ObjectPath(server, uri.Host, uri.AbsolutePath.TrimStart('/'));
                if (!File.Exists(path))
                    return CloudReply.Fail(404, "resource not found");
                return CloudReply.Data(new { task_id = server.StartTask(() => new { result = MediaRoutes.Recognize(MediaRoutes.Decode(File.ReadAllBytes(path), 1, 16000)) }) });
            });
            server.Map("GET", "/ai/recognition/(?<id>[^/]+)", server.TaskStatus);
            server.Map("GET", "/bee-cut/materials", request =>
            {
                int page = int.Parse(request.Query("page") ?? "1"), perPage = int.Parse(request.Query("per_page") ?? "20");
                return CloudReply.Data(new
                {
                    total_count = videos.Count,
                    Items = videos.Values.OrderBy(v => (long)v["created_at"]).Skip((page - 1) * perPage).Take(perPage).Select(v => new
                    {
                        uniqid = v["uniqid"], resource_id = v["resource_id"], type = "video", filename = v["filename"], size = v["size"],
                        title = v["title"], cover_url = v["cover_url"], additional = new { duration = v["duration"] },
                    }),
                });
            });
            server.Map("GET", "/bee-cut/materials/download/(?<uniqid>[^/]+)", request => videos.TryGetValue(request["uniqid"], out var video)
                ? CloudReply.Data(new { url = video["url"] }) : CloudReply.Fail(404, "material not found"));
        }

        /// <summary>The request's bearer token, or null when it has none.</summary>
        private static string Account(CloudRequest request)
        {
            var token = (request.Header("Authorization") ?? "").Trim();
            return token.StartsWith("Bearer ") ? token.Substring(7).Trim() : null;
        }
    }
}
