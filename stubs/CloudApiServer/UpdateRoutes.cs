// Stand-in for the product services' update check, which 015 CommUtilities.Native's Updater and
// 022 Zenvitor.CommUtilities' Updater ask for the latest release of a product. Releases are
// published to it first (POST /update/releases, as a build server would); the check answers the
// highest version published for the product, or data null when there is none. Whether that is
// newer than the running program is for the caller to decide.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;

namespace CloudApiServer
{
    public class UpdateRoutes : ICloudRoutes
    {
        private readonly ConcurrentDictionary<string, List<Dictionary<string, object>>> releases = new ConcurrentDictionary<string, List<Dictionary<string, object>>>();

        public void Register(CloudApiServer server)
        {
            // {app_id, version, changelog?, file_name?, content? (base64 installer)}
            server.Map("POST", "/update/releases", request =>
            {
                var args = request.Json;
                string appId = (string)args["app_id"], version = (string)args["version"];
                if (string.IsNullOrEmpty(appId) || !Version.TryParse(version, out _))
                    return CloudReply.Fail(400, "app_id and version are required");
                var release = new Dictionary<string, object> { ["version"] = version, ["changelog"] = (string)args["changelog"] ?? "" };
                var content = (string)args["content"];
                if (content != null)
                {
                    var data = Convert.FromBase64String(content);
                    release["url"] = server.Store(data, (string)args["file_name"] ?? "setup.exe");
                    using (var md5 = MD5.Create())
                        release["md5"] = BitConverter.ToString(md5.ComputeHash(data)).Replace("-", "").ToLowerInvariant();
                }
                var list = releases.GetOrAdd(appId, _ => new List<Dictionary<string, object>>());
                lock (list)
                    list.Add(release);
                return CloudReply.Data(release);
            });
            server.Map("GET", "/update", request =>
            {
                if (!releases.TryGetValue(request.Query("app_id") ?? "", out var list))
                    return CloudReply.Data(null);
                lock (list)
                    return CloudReply.Data(list.OrderByDescending(r => Version.Parse((string)r["version"])).First());
            });
        }
    }
}
