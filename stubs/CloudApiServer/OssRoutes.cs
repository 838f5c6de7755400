// Stand-in for the Aliyun OSS object storage, as stubs/Aliyun.OSS speaks to it: path-style
// /{bucket}/{key}, requests signed with STS credentials that Token issued (checked, as is the
// request time), multipart upload (initiate, parts, complete, abort) and, on complete, the
// upload callback to the URL the token named (a route of this server, answered in-process),
// whose reply is the complete's answer.
// Objects are served back by GET.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using Newtonsoft.Json.Linq;

namespace CloudApiServer
{
    public class OssRoutes : ICloudRoutes
    {
        public const string Bucket = "zenvitor-cloud";
        private const string ObjectPattern = "/(?<bucket>[a-z0-9-]+)/(?<key>uploads/[^/]+)";

        /// <summary>access key id: secret, security token, expiry.</summary>
        private static readonly ConcurrentDictionary<string, Tuple<string, string, DateTime>> Credentials = new ConcurrentDictionary<string, Tuple<string, string, DateTime>>();
        private readonly ConcurrentDictionary<string, string> uploads = new ConcurrentDictionary<string, string>();

        /// <summary>
        /// The OSS token data for uploading the given (URL-encoded) file names: fresh credentials
        /// for an hour (expiration in seconds), the callback, and an object key per name.
        /// </summary>
        public static JObject Token(IEnumerable<string> fileNames, string callbackUrl, string callbackBody)
        {
            string id = Guid.NewGuid().ToString("N"), secret = Guid.NewGuid().ToString("N"), token = Guid.NewGuid().ToString("N");
            var expiration = DateTime.UtcNow.AddHours(1);
            Credentials[id] = Tuple.Create(secret, token, expiration);
            var objects = new JObject();
            foreach (var name in fileNames)
                objects[name] = "uploads/" + Guid.NewGuid().ToString("N") + Regex.Match(HttpUtility.UrlDecode(name), @"\.[A-Za-z0-9]{1,5}$").Value;
            return new JObject
            {
                ["bucket"] = Bucket,
                ["endpoint"] = "oss.zenvitor.example",
                ["region"] = "local",
                ["region_id"] = "local",
                ["location"] = "local",
                ["credential"] = new JObject { ["access_key_id"] = id, ["access_key_secret"] = secret, ["security_token"] = token, ["expiration"] = 3600 },
                ["callback"] = new JObject { ["url"] = callbackUrl, ["body"] = callbackBody, ["type"] = "application/x-www-form-urlencoded" },
                ["objects"] = objects,
            };
        }

        /// <summary>Where an object is kept; its URL is BaseAddress + bucket/key.</summary>
        public static string ObjectPath(CloudApiServer server, string bucket, string key)
        {
            return Path.Combine(server.StoreFolder, "oss", bucket, key);
        }

        public void Register(CloudApiServer server)
        {
            server.Map("GET", ObjectPattern, request =>
            {
                var path = ObjectPath(server, request["bucket"], request["key"]);
                return File.Exists(path) ? CloudReply.Bytes(File.ReadAllBytes(path)) : CloudReply.Fail(404, "NoSuchKey");
            });
            server.Map("POST", ObjectPattern, request => Check(request) ?? (request.Query("uploadId") == null ? Initiate(request) : Complete(server, request)));
            server.Map("PUT", ObjectPattern, request =>
            {
                var denied = Check(request);
                if (denied != null || !uploads.TryGetValue(request.Query("uploadId") ?? "", out var folder))
                    return denied ?? CloudReply.Fail(404, "NoSuchUpload");
                File.WriteAllBytes(Path.Combine(folder, request.Query("partNumber")), request.Body);
                var reply = CloudReply.Text("");
                reply.Headers["ETag"] = Md5(request.Body);
                return reply;
            });
            server.Map("DELETE", ObjectPattern, request =>
            {
                var denied = Check(request);
                if (denied != null || !uploads.TryRemove(request.Query("uploadId") ?? "", out var folder))
                    return denied ?? CloudReply.Fail(404, "NoSuchUpload");
                Directory.Delete(folder, true);
                return new CloudReply { Code = 204, Body = new byte[0] };
            });

            CloudReply Initiate(CloudRequest request)
            {
                var id = Guid.NewGuid().ToString("N");
                uploads[id] = Path.Combine(server.StoreFolder, "parts", id);
                Directory.CreateDirectory(uploads[id]);
                File.WriteAllText(Path.Combine(uploads[id], "type"), request.ContentType ?? "application/octet-stream");
                return CloudReply.Text(id);
            }
        }

        private CloudReply Complete(CloudApiServer server, CloudRequest request)
        {
            if (!uploads.TryRemove(request.Query("uploadId"), out var folder))
                return CloudReply.Fail(404, "NoSuchUpload");
            var target = ObjectPath(server, request["bucket"], request["key"]);
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            using (var output = File.Create(target))
                foreach (var part in request.Text.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(line => line.Split(' ')))
                {
                    var path = Path.Combine(folder, part[0]);
                    var data = File.Exists(path) ? File.ReadAllBytes(path) : null;
                    if (data == null || Md5(data) != part[1])
                        return CloudReply.Fail(400, "InvalidPart " + part[0]);
                    output.Write(data, 0, data.Length);
                }
            var type = File.ReadAllText(Path.Combine(folder, "type"));
            Directory.Delete(folder, true);
            var callback = request.Header("x-oss-callback");
            if (callback == null)
                return CloudReply.Data(new { bucket = request["bucket"], key = request["key"] });
            var spec = JObject.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(callback)));
            var body = ((string)spec["callbackBody"])
                .Replace("${bucket}", request["bucket"]).Replace("${object}", request["key"]).Replace("${mimeType}", type)
                .Replace("${size}", new FileInfo(target).Length.ToString()).Replace("${etag}", Md5(File.ReadAllBytes(target)));
            // The callback URLs are this server's own, so it answers them itself.
            var headers = new NameValueCollection { { "Content-Type", "application/x-www-form-urlencoded" } };
            var reply = server.Handle(new CloudRequest("POST", new Uri((string)spec["callbackUrl"]), headers, Encoding.UTF8.GetBytes(body)));
            return reply.Code == 200 ? reply : CloudReply.Fail(203, "CallbackFailed: " + Encoding.UTF8.GetString(reply.Body));
        }

        /// <summary>Null when the request carries valid, unexpired credentials, a good signature and the right time.</summary>
        private static CloudReply Check(CloudRequest request)
        {
            var auth = Regex.Match(request.Header("Authorization") ?? "", "^OSS ([^:]+):(.+)$");
            if (!auth.Success || !Credentials.TryGetValue(auth.Groups[1].Value, out var credential) || credential.Item2 != request.Header("x-oss-security-token"))
                return CloudReply.Fail(403, "InvalidAccessKeyId");
            if (credential.Item3 < DateTime.UtcNow)
                return CloudReply.Fail(403, "SecurityTokenExpired");
            if (!DateTime.TryParse(request.Header("Date"), out var date) || Math.Abs((date.ToUniversalTime() - DateTime.UtcNow).TotalMinutes) > 15)
                return CloudReply.Fail(403, "RequestTimeTooSkewed");
            using (var hmac = new HMACSHA1(Encoding.UTF8.GetBytes(credential.Item1)))
                if (Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(request.Method + "\n" + request.ContentType + "\n" +
                        request.Header("Date") + "\n/" + request["bucket"] + "/" + request["key"]))) != auth.Groups[2].Value)
                    return CloudReply.Fail(403, "SignatureDoesNotMatch");
            return null;
        }

        private static string Md5(byte[] data)
        {
            using (var md5 = MD5.Create())
                return BitConverter.ToString(md5.ComputeHash(data)).Replace("-", "");
        }
    }
}
