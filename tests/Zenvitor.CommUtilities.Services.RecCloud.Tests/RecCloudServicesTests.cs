using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using Xunit;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Zenvitor.CommUtilities.Services.RecCloud.Services;

namespace Zenvitor.CommUtilities.Services.RecCloud.Tests
{
    /// <summary>
    /// The cloud library's uploads, account and recognition against the local stand-in server.
    /// One class, so that tests which change the process-wide settings run one at a time.
    /// </summary>
    public class RecCloudServicesTests
    {
        private static readonly CloudApiServer.CloudApiServer Server = CloudApiServer.CloudApiServer.Shared;
        private static readonly Random Random = new Random();

        static RecCloudServicesTests()
        {
            RecCloudServiceConfig.InitConfig("api-key", false, new AppInfo { AppId = "7", AppName = "Recorder" });
        }

        private static string Video(int size = 64 * 1024)
        {
            var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".mp4");
            var data = new byte[size];
            Random.NextBytes(data);
            File.WriteAllBytes(path, data);
            return path;
        }

        [Fact]
        public async Task AVideoIsUploadedOnceAndThenFoundByItsHash()
        {
            var file = Video();
            var uploader = new RecCloudUploader("1.0", "Recorder");
            var progress = new List<int>();
            uploader.ProgressChanged = (s, e) => progress.Add(e.ProgressPercentage);

            var first = await uploader.DoUpload("token", "42", file, new VideoEditRequest("clip", "en"));
            var again = await uploader.DoUpload("token", "42", file, new VideoEditRequest("clip", "en"));
            var otherAccount = await uploader.DoUpload("other-token", "43", file, new VideoEditRequest("clip", "en"));

            Assert.Equal(ResultStatue.Success, first.ResultStatue);
            Assert.Equal(File.ReadAllBytes(file), new WebClient().DownloadData(first.VideoInfo.PlayUrl));
            Assert.Equal(100, progress.Last());
            Assert.Equal(ResultStatue.Repeat, again.ResultStatue);
            Assert.Equal(first.VideoInfo.UniqId, again.VideoInfo.UniqId);
            Assert.Equal(first.VideoInfo.PlayUrl, await RecCloudUploader.GetVideoPlayUrl("token", first.VideoInfo.UniqId, "en"));
            // Another account's library does not hold it: it gets its own video.
            Assert.Equal(ResultStatue.Success, otherAccount.ResultStatue);
            Assert.NotEqual(first.VideoInfo.UniqId, otherAccount.VideoInfo.UniqId);
        }

        [Fact]
        public async Task ASignedOutUploadIsRefusedAndStoresNothing()
        {
            // As 005 uploads a recording: with the sign-in service's token and user id, and no one signed in.
            var stored = (await RecCloudMaterialService.GetCloudMaterialInfo("token", 1, 1)).total_count;

            var result = await new RecCloudUploader("1.0", "Recorder").DoUpload(Passport.Instance.ApiToken, Passport.Instance.UserId, Video(), new VideoEditRequest("clip", "en"));

            Assert.Equal(ResultStatue.NeedLogin, result.ResultStatue);
            Assert.Equal(stored, (await RecCloudMaterialService.GetCloudMaterialInfo("token", 1, 1)).total_count);
        }

        [Fact]
        public async Task VideosOneAlreadyUploadedEndInOneNewPlaylist()
        {
            var uploaded = Video();
            await new RecCloudUploader("1.0", "Recorder").DoUpload("token", "42", uploaded, new VideoEditRequest("one", "en"));
            var models = new[] { new MultiVideoUploadModel("one", uploaded), new MultiVideoUploadModel("two", Video()) };
            var result = await new MutiVideoUploader().DoMutiVideoUpload("token", "42", "en", models, new CreatePlayListRequest("holiday", "en"));

            Assert.Equal(ResultStatue.Success, result.ResultStatue);
            Assert.All(models, m => Assert.Equal(MultiVideoUploadModel.UploadState.Success, m.FileUploadState));
            Assert.Equal(100, models[1].ProgressPercentage);
            // The playlist as the server holds it (adding no video answers it).
            var client = new WebClient();
            client.Headers[HttpRequestHeader.ContentType] = "application/json";
            var playlist = JObject.Parse(client.UploadString(result.PlayListInfo.open_url + "/videos", "{\"video_uniqids\":[]}"));
            Assert.Equal(models.Select(m => m.VideoInfo.UniqId).OrderBy(id => id), playlist["data"]["videos"].Values<string>().OrderBy(id => id));
        }

        [Fact]
        public async Task TheQuotaCannotBeReadWithoutSigningIn()
        {
            var result = await new AccountService().CheckQuateEnough(Video(), "token", "42");

            Assert.Equal(AccountService.QuateCheckResult.FaildGetAccount, result.QuateCheckResult);
            Assert.Null(result.AccountInfo);
        }

        [Fact]
        public async Task CloudSpeechRecognitionGivesTheSegments()
        {
            // One second of silence, then half a second of a tone, as 16 kHz mono WAV.
            var samples = Enumerable.Range(0, 24000).Select(i => i < 16000 ? (short)0 : (short)(Math.Sin(i / 5.0) * 8000)).ToArray();
            var wav = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".wav");
            using (var writer = new BinaryWriter(File.Create(wav)))
            {
                writer.Write(Encoding.ASCII.GetBytes("RIFF"));
                writer.Write(36 + samples.Length * 2);
                writer.Write(Encoding.ASCII.GetBytes("WAVEfmt "));
                foreach (var value in new[] { 16, 0x10001, 16000, 32000, 0x100002 })
                    writer.Write(value);
                writer.Write(Encoding.ASCII.GetBytes("data"));
                writer.Write(samples.Length * 2);
                foreach (var sample in samples)
                    writer.Write(sample);
            }

            var result = await new SpeechRecognitionService().DoConvertAsync(new SpeechRecognitionRequestArgs(wav, "en"), "token");

            Assert.Equal(RecCloudResultStatue.Success, result.ResultStatue);
            var segment = Assert.Single(result.ResultDetiels);
            Assert.InRange(segment.start, 980, 1020);
            Assert.InRange(segment.end, 1480, 1520);
        }

        [Fact]
        public async Task TheEditUploaderUploadsAndLinksTheEditor()
        {
            var result = await new RecCloudEditUploader("1.0", "Recorder").DoUploadAndGetEditUrl("token", "42", Video(), EditType.oss_clip, "en");

            Assert.Equal(ResultStatue.Success, result.ResultStatue);
            Assert.StartsWith("https://www.videoportal.example", result.JumpUrl);
            Assert.Contains("/trim-video-online?resource_id=", result.JumpUrl);
            Assert.EndsWith("&source_from=7", result.JumpUrl);
        }

        [Fact]
        public async Task FailuresAreReported()
        {
            // Quota exceeded: the storage refuses the upload.
            CloudApiServer.RecCloudRoutes.StorageQuota = 1000;
            try
            {
                var full = await new RecCloudUploader("1.0", "Recorder").DoUpload("token", "quota-user", Video(), new VideoEditRequest("clip", "en"));
                Assert.Equal(ResultStatue.Inadequate, full.ResultStatue);
            }
            finally
            {
                CloudApiServer.RecCloudRoutes.StorageQuota = 10L << 30;
            }

            // Token refused: the edit upload's token needs the application's API key.
            ServicesConfig.ApiKey = null;
            try
            {
                var refused = await new RecCloudEditUploader("1.0", "Recorder").DoUploadAndGetEditUrl("token", "42", Video(), EditType.Crop, "en");
                Assert.Equal(ResultStatue.NetworkError, refused.ResultStatue);
                Assert.Equal("Request token faild.", refused.Message);
            }
            finally
            {
                ServicesConfig.ApiKey = "api-key";
            }

            // Network failure: nothing answers.
            Environment.SetEnvironmentVariable(HttpHelper.ServerVariable, "http://127.0.0.1:1/");
            try
            {
                var offline = await new RecCloudUploader("1.0", "Recorder").DoUpload("", "42", Video(), new VideoEditRequest("clip", "en"));
                Assert.Equal(ResultStatue.NetworkError, offline.ResultStatue);
            }
            finally
            {
                Environment.SetEnvironmentVariable(HttpHelper.ServerVariable, Server.BaseAddress);
            }
        }
    }
}
