// Stand-in for the Aliyun OSS SDK, which is not served: the members that 003
// Zenvitor.CommUtilities.Services.Oss calls, written from those calls. It speaks its own small
// protocol with the local stand-in server (stubs/CloudApiServer, OssRoutes.cs): path-style URLs
// {endpoint}/{bucket}/{key}, requests signed with the STS credentials and the (server) time, a
// multipart upload of initiate, parts and complete, the complete answering with the callback's
// reply. Like HttpHelper it sends every request to ZENVITOR_SERVER when that is set.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using Aliyun.OSS.Common;
using Aliyun.OSS.Model;
using Newtonsoft.Json;

namespace Aliyun.OSS
{
    public class OssClient
    {
        private readonly string endpoint, accessKeyId, accessKeySecret, securityToken;
        private readonly ClientConfiguration configuration;

        public OssClient(string endpoint, string accessKeyId, string accessKeySecret, string securityToken, ClientConfiguration configuration)
        {
            this.endpoint = endpoint;
            this.accessKeyId = accessKeyId;
            this.accessKeySecret = accessKeySecret;
            this.securityToken = securityToken;
            this.configuration = configuration;
        }

        public InitiateMultipartUploadResult InitiateMultipartUpload(InitiateMultipartUploadRequest request)
        {
            using (var response = Send("POST", request.BucketName, request.Key, "uploads", request.ObjectMetadata, null, 0, null))
            using (var reader = new StreamReader(response.GetResponseStream()))
                return new InitiateMultipartUploadResult { UploadId = reader.ReadToEnd() };
        }

        /// <summary>Sends PartSize bytes of InputStream from its position.</summary>
        public UploadPartResult UploadPart(UploadPartRequest request)
        {
            var query = "partNumber=" + request.PartNumber + "&uploadId=" + request.UploadId;
            using (var response = Send("PUT", request.BucketName, request.Key, query, null, request.InputStream, request.PartSize, request.StreamTransferProgress))
                return new UploadPartResult { PartNumber = request.PartNumber, PartETag = new PartETag(request.PartNumber, response.Headers["ETag"]) };
        }

        /// <summary>ResponseStream holds the callback's reply (or the object's key without a callback).</summary>
        public CompleteMultipartUploadResult CompleteMultipartUpload(CompleteMultipartUploadRequest request)
        {
            var body = Encoding.UTF8.GetBytes(string.Join("\n", request.PartETags.Select(p => p.PartNumber + " " + p.ETag)));
            using (var response = Send("POST", request.BucketName, request.Key, "uploadId=" + request.UploadId, request.Metadata, new MemoryStream(body), body.Length, null))
            {
                var reply = new MemoryStream();
                response.GetResponseStream().CopyTo(reply);
                reply.Position = 0;
                return new CompleteMultipartUploadResult { ResponseStream = reply };
            }
        }

        public void AbortMultipartUpload(AbortMultipartUploadRequest request)
        {
            Send("DELETE", request.BucketName, request.Key, "uploadId=" + request.UploadId, null, null, 0, null).Close();
        }

        private HttpWebResponse Send(string method, string bucket, string key, string query, ObjectMetadata metadata, Stream body, long length, EventHandler<StreamTransferProgressArgs> progress)
        {
            var url = (configuration.Protocol == Protocol.Https ? "https://" : "http://") + endpoint + "/" + bucket + "/" + key + "?" + query;
            var server = Environment.GetEnvironmentVariable("ZENVITOR_SERVER");
            if (!string.IsNullOrEmpty(server))
                url = server.TrimEnd('/') + new Uri(url).PathAndQuery;
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = method;
            request.Date = DateTime.UtcNow.AddSeconds(configuration.EpochOffset);
            if (metadata != null)
            {
                request.ContentType = metadata.ContentType;
                foreach (var header in metadata.Headers)
                    request.Headers[header.Key] = header.Value;
                foreach (var meta in metadata.UserMetadata)
                    request.Headers["x-oss-meta-" + meta.Key] = meta.Value;
            }
            request.Headers["x-oss-security-token"] = securityToken;
            using (var hmac = new HMACSHA1(Encoding.UTF8.GetBytes(accessKeySecret)))
                request.Headers["Authorization"] = "OSS " + accessKeyId + ":" + Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(
                    method + "\n" + request.ContentType + "\n" + request.Headers["Date"] + "\n/" + bucket + "/" + key)));
            try
            {
                request.ContentLength = length;
                if (body != null)
                {
                    request.AllowWriteStreamBuffering = false;
                    using (var stream = request.GetRequestStream())
                    {
                        var buffer = new byte[64 * 1024];
                        long sent = 0;
                        int read;
                        while (sent < length && (read = body.Read(buffer, 0, (int)Math.Min(buffer.Length, length - sent))) > 0)
                        {
                            stream.Write(buffer, 0, read);
                            sent += read;
                            progress?.Invoke(this, new StreamTransferProgressArgs(sent, length));
                        }
                    }
                }
                return (HttpWebResponse)request.GetResponse();
            }
            catch (WebException e) when (e.Response is HttpWebResponse response)
            {
                using (var reader = new StreamReader(response.GetResponseStream()))
                    throw new OssException(reader.ReadToEnd(), e) { RequestId = response.Headers["x-oss-request-id"], HostId = request.RequestUri.Host };
            }
        }
    }

    public class ObjectMetadata
    {
        internal readonly Dictionary<string, string> Headers = new Dictionary<string, string>();

        public string ContentType { get; set; }

        public IDictionary<string, string> UserMetadata { get; } = new Dictionary<string, string>();

        public void AddHeader(string key, string value)
        {
            Headers[key] = value;
        }
    }

    public class PartETag
    {
        public PartETag(int partNumber, string eTag)
        {
            PartNumber = partNumber;
            ETag = eTag;
        }

        public int PartNumber { get; }

        public string ETag { get; }
    }

    public class StreamTransferProgressArgs : EventArgs
    {
        public StreamTransferProgressArgs(long transferredBytes, long totalBytes)
        {
            TransferredBytes = transferredBytes;
            TotalBytes = totalBytes;
        }

        /// <summary>Bytes of the current request sent so far.</summary>
        public long TransferredBytes { get; }

        public long TotalBytes { get; }
    }
}

namespace Aliyun.OSS.Model
{
    public class InitiateMultipartUploadRequest
    {
        public InitiateMultipartUploadRequest(string bucketName, string key, ObjectMetadata objectMetadata)
        {
            BucketName = bucketName;
            Key = key;
            ObjectMetadata = objectMetadata;
        }

        public string BucketName { get; }
        public string Key { get; }
        public ObjectMetadata ObjectMetadata { get; }
    }

    public class InitiateMultipartUploadResult
    {
        public string UploadId { get; internal set; }
    }

    public class UploadPartRequest
    {
        public UploadPartRequest(string bucketName, string key, string uploadId)
        {
            BucketName = bucketName;
            Key = key;
            UploadId = uploadId;
        }

        public string BucketName { get; }
        public string Key { get; }
        public string UploadId { get; }
        public Stream InputStream { get; set; }
        public long PartSize { get; set; }
        public int PartNumber { get; set; }
        public EventHandler<StreamTransferProgressArgs> StreamTransferProgress { get; set; }
    }

    public class UploadPartResult
    {
        public int PartNumber { get; internal set; }
        public PartETag PartETag { get; internal set; }
    }

    public class CompleteMultipartUploadRequest
    {
        public CompleteMultipartUploadRequest(string bucketName, string key, string uploadId)
        {
            BucketName = bucketName;
            Key = key;
            UploadId = uploadId;
        }

        public string BucketName { get; }
        public string Key { get; set; }
        public string UploadId { get; }
        public IList<PartETag> PartETags { get; } = new List<PartETag>();
        public ObjectMetadata Metadata { get; set; }
    }

    public class CompleteMultipartUploadResult
    {
        public Stream ResponseStream { get; internal set; }
    }

    public class AbortMultipartUploadRequest
    {
        public AbortMultipartUploadRequest(string bucketName, string key, string uploadId)
        {
            BucketName = bucketName;
            Key = key;
            UploadId = uploadId;
        }

        public string BucketName { get; }
        public string Key { get; }
        public string UploadId { get; }
    }
}

namespace Aliyun.OSS.Common
{
    public enum Protocol
    {
        Http,
        Https,
    }

    public class ClientConfiguration
    {
        internal long EpochOffset;

        public Protocol Protocol { get; set; } = Protocol.Https;

        /// <summary>Signs with this time (epoch seconds, e.g. the server's) in place of the local clock.</summary>
        public void SetCustomEpochTicks(long epochSeconds)
        {
            EpochOffset = epochSeconds - DateTimeOffset.UtcNow.ToUnixTimeSeconds();
        }
    }

    public class OssException : Exception
    {
        public OssException(string message, Exception innerException) : base(message, innerException)
        {
        }

        public string RequestId { get; set; }

        public string HostId { get; set; }
    }
}

namespace Aliyun.OSS.Util
{
    /// <summary>The x-oss-callback header: base64 of {callbackUrl, callbackBody}.</summary>
    public class CallbackHeaderBuilder
    {
        private readonly string callbackUrl, callbackBody;

        public CallbackHeaderBuilder(string callbackUrl, string callbackBody)
        {
            this.callbackUrl = callbackUrl;
            this.callbackBody = callbackBody;
        }

        public string Build()
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new { callbackUrl, callbackBody })));
        }
    }
}
