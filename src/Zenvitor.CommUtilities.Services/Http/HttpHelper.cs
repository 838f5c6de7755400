using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Zenvitor.CommUtilities.Services.Http.Helpers;

namespace Zenvitor.CommUtilities.Services.Http
{
    /// <summary>
    /// HTTP client of the cloud services. No method throws: the status, body and any exception
    /// (a WebException with Status Timeout when the request timed out) come back in the HttpResult.
    /// </summary>
    public static class HttpHelper
    {
        /// <summary>
        /// Environment variable holding a base address (e.g. http://127.0.0.1:5123/) that takes the
        /// place of scheme and host of every request; unset, the URLs stand as given.
        /// </summary>
        public const string ServerVariable = "ZENVITOR_SERVER";

        /// <summary>
        /// Epoch seconds of the Date header of the last response that carried one.
        /// </summary>
        public static long LastEffectiveResponseDateTime { get; private set; }

        public static Task<HttpResult> Get(string url, HttpHeaders headers = null, bool keepAlive = true)
        {
            return Send("GET", url, headers, keepAlive, null, null);
        }

        public static Task<HttpResult> JsonPost(string url, string json, HttpHeaders headers = null, bool keepAlive = true)
        {
            return Send("POST", url, headers, keepAlive, "application/json", Write(json));
        }

        public static Task<HttpResult> Put(string url, string body, HttpHeaders headers, string contentType)
        {
            return Send("PUT", url, headers, true, contentType, Write(body));
        }

        /// <summary>
        /// Posts multipart/form-data: a KeyValue with a FilePath is sent as that file's content,
        /// the others as text fields.
        /// </summary>
        public static Task<HttpResult> MutiFormDataPost(string url, List<KeyValue> keyValues, bool keepAlive = true, HttpHeaders headers = null)
        {
            var boundary = "----" + Guid.NewGuid().ToString("N");
            return Send("POST", url, headers, keepAlive, "multipart/form-data; boundary=" + boundary, stream =>
            {
                foreach (var keyValue in keyValues)
                {
                    var head = new StringBuilder("--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + keyValue.Key + "\"");
                    if (string.IsNullOrEmpty(keyValue.FilePath))
                        head.Append("\r\n\r\n" + keyValue.Value);
                    else
                        head.Append("; filename=\"" + Path.GetFileName(keyValue.FilePath) + "\"\r\nContent-Type: " +
                            HttpMimeHelper.GetMimeType(HttpMimeHelper.GetFileExtention(keyValue.FilePath)) + "\r\n\r\n");
                    Write(head.ToString())(stream);
                    if (!string.IsNullOrEmpty(keyValue.FilePath))
                        using (var file = File.OpenRead(keyValue.FilePath))
                            file.CopyTo(stream);
                    Write("\r\n")(stream);
                }
                Write("--" + boundary + "--\r\n")(stream);
            });
        }

        /// <summary>
        /// Opens the body of url for reading; throws the request's exception when it fails.
        /// </summary>
        public static async Task<Stream> Download(string url)
        {
            var result = await Get(url);
            if (result.Status == HttpStatusCode.OK)
                return result.Stream;
            result.Dispose();
            throw result.Exception ?? new WebException("Download failed: " + result.Status);
        }

        /// <summary>
        /// Writes contentLength bytes of stream (all of it when the length is unknown, -1) to path.
        /// </summary>
        public static void ReadAllAsFile(Stream stream, long contentLength, string path)
        {
            var buffer = new byte[81920];
            var left = contentLength < 0 ? long.MaxValue : contentLength;
            using (var file = File.Create(path))
            {
                int read;
                while (left > 0 && (read = stream.Read(buffer, 0, (int)Math.Min(buffer.Length, left))) > 0)
                {
                    file.Write(buffer, 0, read);
                    left -= read;
                }
            }
        }

        /// <summary>
        /// url with its scheme and host replaced by the ZENVITOR_SERVER base address, when set.
        /// </summary>
        public static string MapUrl(string url)
        {
            var server = Environment.GetEnvironmentVariable(ServerVariable);
            if (string.IsNullOrEmpty(server))
                return url;
            return server.TrimEnd('/') + new Uri(url).PathAndQuery;
        }

        private static Action<Stream> Write(string text)
        {
            return stream =>
            {
                var bytes = Encoding.UTF8.GetBytes(text ?? string.Empty);
                stream.Write(bytes, 0, bytes.Length);
            };
        }

        private static Task<HttpResult> Send(string method, string url, HttpHeaders headers, bool keepAlive, string contentType, Action<Stream> writeBody)
        {
            return Task.Run(() =>
            {
                var result = new HttpResult();
                try
                {
                    var request = (HttpWebRequest)WebRequest.Create(MapUrl(url));
                    request.Method = method;
                    request.KeepAlive = keepAlive;
                    headers?.ApplyTo(request);
                    if (writeBody != null)
                    {
                        request.ContentType = contentType;
                        using (var body = request.GetRequestStreamWithTimeout())
                            writeBody(body);
                    }
                    SetResponse(result, (HttpWebResponse)request.GetResponseWithTimeout());
                }
                catch (WebException e)
                {
                    result.Exception = e;
                    if (e.Response is HttpWebResponse response)
                        SetResponse(result, response);
                }
                catch (Exception e)
                {
                    result.Exception = e;
                }
                return result;
            });
        }

        private static void SetResponse(HttpResult result, HttpWebResponse response)
        {
            result.HttpWebResponse = response;
            result.Status = response.StatusCode;
            result.Stream = response.GetResponseStream();
            if (DateTimeOffset.TryParse(response.Headers[HttpResponseHeader.Date], CultureInfo.InvariantCulture,
                    DateTimeStyles.AssumeUniversal, out var date))
                LastEffectiveResponseDateTime = date.ToUnixTimeSeconds();
        }
    }
}
