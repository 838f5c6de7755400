using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using Xunit;
using Zenvitor.CommUtilities.Services.Oss.Models;

namespace Zenvitor.CommUtilities.Services.Oss.Tests
{
    /// <summary>The OSS upload (token, multipart upload, callback) against the local stand-in server.</summary>
    public class OssServiceBaseTests
    {
        public class Resource : OssResourceDataBase
        {
            public string url { get; set; }
            public long size { get; set; }
        }

        /// <summary>A service of the portal's kind, uploading in 100 KB parts.</summary>
        private class PortalOssService : OssServiceBase<Resource>
        {
            public string TokenUrl = "https://gw.apigateway.example/app/portal/v2/authorizations/oss";
            public bool FailConfig;

            protected override string GetOssTokenServerUrl() => TokenUrl;

            protected override OssConfig CreateOssConfig(OssToken token, string fileName, string uid, Dictionary<string, string> keyValues)
            {
                if (FailConfig) throw new InvalidOperationException("no credential");
                var config = base.CreateOssConfig(token, fileName, uid, keyValues);
                config.UploadPartSize = 100 * 1024;
                return config;
            }
        }

        static OssServiceBaseTests()
        {
            var server = CloudApiServer.CloudApiServer.Shared;
        }

        [Fact]
        public async Task UploadsInPartsAndReturnsTheCallbacksResource()
        {
            var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + " clip.mp4");
            var data = new byte[250 * 1024];
            new Random(1).NextBytes(data);
            File.WriteAllBytes(file, data);
            var service = new PortalOssService();
            var progress = new List<int>();
            service.ProgressChanged += (s, e) => progress.Add(e.ProgressPercentage);

            var resource = await service.UploadFile(file, "token", "42", "", new Dictionary<string, string> { { "file_md5", "abc" } });

            Assert.Equal(200, resource.Status);
            Assert.False(string.IsNullOrEmpty(resource.ResourceId));
            Assert.Equal(data.Length, resource.size);
            Assert.Equal(data, new WebClient().DownloadData(resource.url));
            Assert.Equal(100, progress[progress.Count - 1]);
            Assert.Equal(progress.Count, new HashSet<int>(progress).Count);
        }

        [Fact]
        public async Task FilesUploadedOnOneBatchOfAuthorizationsKeepTheirOwnObjects()
        {
            var first = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".mp4");
            var second = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".mp4");
            File.WriteAllText(first, "first video");
            File.WriteAllText(second, "second video");
            var service = new PortalOssService { BatchOssAuthCount = 2 };

            var firstResource = await service.UploadFile(first, "token", "42");
            var secondResource = await service.UploadFile(second, "token", "42");

            Assert.Equal("first video", new WebClient().DownloadString(firstResource.url));
            Assert.Equal("second video", new WebClient().DownloadString(secondResource.url));
        }

        [Fact]
        public async Task ARefusedTokenIsReported()
        {
            var file = Path.GetTempFileName();
            File.WriteAllText(file, "video");
            // The tech gateway refuses a token request without an API key.
            var service = new PortalOssService { TokenUrl = "https://gw.service.example/tech//authorizations/oss" };

            var error = await Assert.ThrowsAsync<OssServicesException>(() => service.UploadFile(file, "", "42"));

            Assert.Equal(ErrorCode.GetTokenFaild, error.ErrorCode);
            Assert.Contains("invalid api key", error.Message);
        }

        [Fact]
        public async Task AFailedUploadSetupLeavesTheNextUploadFree()
        {
            var file = Path.GetTempFileName();
            File.WriteAllText(file, "video");
            var service = new PortalOssService { FailConfig = true };
            await Assert.ThrowsAsync<InvalidOperationException>(() => service.UploadFile(file, "token", "42"));

            service.FailConfig = false;
            var upload = service.UploadFile(file, "token", "42");

            Assert.Same(upload, await Task.WhenAny(upload, Task.Delay(30000)));
            Assert.Equal(200, (await upload).Status);
        }
    }
}
