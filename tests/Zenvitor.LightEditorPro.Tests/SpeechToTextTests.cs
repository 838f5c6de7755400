using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using RecCloud.WebServer;
using Xunit;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Zenvitor.LightEditorPro.Helpers;

namespace Zenvitor.LightEditorPro.Tests
{
    /// <summary>
    /// The speech-to-text tool's job as AIVoiceToTextViewModel runs it (upload the audio, convert it,
    /// read the record's text, then its summary), against the local stand-in server.
    /// </summary>
    public class SpeechToTextTests
    {
        private static readonly CloudApiServer.CloudApiServer Server = CloudApiServer.CloudApiServer.Shared;

        static SpeechToTextTests()
        {
            RecCloudServiceConfig.InitConfig("api-key", false, new Zenvitor.CommUtilities.Services.Base.AppInfo { AppId = "7", AppName = "LightEditor" });
            RecCloud.WebServer.Helper.HttpHelper.PollInterval = TimeSpan.FromMilliseconds(50);
        }

        /// <summary>A 16 kHz mono WAV: a tone during each (start, end) span in seconds, silence elsewhere.</summary>
        private static string Recording(double length, params double[] spans)
        {
            var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".wav");
            var samples = (int)(length * 16000);
            using (var writer = new BinaryWriter(File.Create(path)))
            {
                writer.Write("RIFF".ToCharArray()); writer.Write(36 + samples * 2); writer.Write("WAVEfmt ".ToCharArray());
                writer.Write(16); writer.Write((short)1); writer.Write((short)1); writer.Write(16000); writer.Write(32000); writer.Write((short)2); writer.Write((short)16);
                writer.Write("data".ToCharArray()); writer.Write(samples * 2);
                for (var i = 0; i < samples; i++)
                {
                    var loud = Enumerable.Range(0, spans.Length / 2).Any(s => i >= spans[2 * s] * 16000 && i < spans[2 * s + 1] * 16000);
                    writer.Write(loud ? (short)(Math.Sin(2 * Math.PI * 440 * i / 16000) * 8000) : (short)0);
                }
            }
            return path;
        }

        private static async Task<string> Upload(string path)
        {
            var result = await new RecCloudUploader("1.0", "LightEditor").DoUpload("token", "42", path, new VideoEditRequest("talk", "en"));
            Assert.False(string.IsNullOrEmpty(result.VideoInfo?.UniqId));
            return result.VideoInfo.UniqId;
        }

        [Fact]
        public async Task AnUploadedRecordingIsTurnedIntoTextWithASummary()
        {
            var uniqid = await Upload(Recording(4.5, 0.5, 1.5, 2.5, 3.5));
            var process = new AIAudioToTextProcess("aiVoiceToText", "talk", "", "", 0, "en");

            var item = await process.AiAudioToText(uniqid, 4.5);
            var data = await process.GetConversationDataTask(item.task_id);
            var summary = await process.AiTextSummary(item.task_id, 4.5);

            Assert.Equal(2, data.content.ToString().Split('\n').Length);
            Assert.StartsWith("00:00", data.content.ToString());
            Assert.Equal(1, summary.state);
            Assert.False(string.IsNullOrEmpty(summary.summary));
            Assert.NotNull(summary.translation);
        }

        [Fact]
        public async Task AudioCutShortByACancelIsNotKeptForTheNextRun()
        {
            var output = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".wav");
            var extraction = Task.Run(() => AudioHelper.ExecuteFFmpeg("ffmpeg", "-re -f lavfi -i sine=duration=30 \"" + output + "\" -y", output));
            for (var i = 0; i < 100 && !(File.Exists(output) && new FileInfo(output).Length > 1024); i++)
                await Task.Delay(100);
            AudioHelper.Cancel();

            Assert.False(await extraction);
            Assert.False(File.Exists(output));
        }
    }
}
