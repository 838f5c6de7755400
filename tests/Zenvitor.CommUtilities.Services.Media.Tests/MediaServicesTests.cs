using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Xunit;
using Zenvitor.CommUtilities.Services.Base;

namespace Zenvitor.CommUtilities.Services.Media.Tests
{
    /// <summary>The media services against the local stand-in server: create a task, poll it, take its result.</summary>
    public class MediaServicesTests
    {
        static MediaServicesTests()
        {
            var server = CloudApiServer.CloudApiServer.Shared;
            MediaServicesConfig.InitConfig("api-key", false, new AppInfo { AppId = "1", AppName = "tests" });
        }

        /// <summary>A 16-bit PCM WAV file whose sample at (index, channel) is given.</summary>
        private static string Wav(int channels, double seconds, Func<int, int, double> sample)
        {
            const int rate = 16000;
            var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".wav");
            var count = (int)(rate * seconds);
            using (var writer = new BinaryWriter(File.Create(path)))
            {
                writer.Write(Encoding.ASCII.GetBytes("RIFF"));
                writer.Write(36 + count * channels * 2);
                writer.Write(Encoding.ASCII.GetBytes("WAVEfmt "));
                writer.Write(16);
                writer.Write((short)1);
                writer.Write((short)channels);
                writer.Write(rate);
                writer.Write(rate * channels * 2);
                writer.Write((short)(channels * 2));
                writer.Write((short)16);
                writer.Write(Encoding.ASCII.GetBytes("data"));
                writer.Write(count * channels * 2);
                for (var i = 0; i < count; i++)
                    for (var c = 0; c < channels; c++)
                        writer.Write((short)(sample(i, c) * 10000));
            }
            return path;
        }

        private static double Tone(int index, double hz) => Math.Sin(2 * Math.PI * hz * index / 16000);

        [Fact]
        public async Task SpeechRecognitionIsPolledToItsSegments()
        {
            // Sound from 0 to 0.5 s and from 1.5 to 2 s.
            var file = Wav(1, 2, (i, c) => i < 8000 || i >= 24000 ? Tone(i, 440) : 0);
            var progress = 0;
            var service = new SpeechRecognition { ProgressCallback = (s, p) => progress = p };

            var result = await service.DoConvertAsync(new SpeechRecognitionRequestArgs(file, "en-US"), "token");

            Assert.Equal(ResultStatue.Success, result.ResultStatue);
            Assert.Equal(100, progress);
            Assert.Equal(2, result.ResultDetiels.Count);
            Assert.InRange(result.ResultDetiels[0].start, 0, 20);
            Assert.InRange(result.ResultDetiels[0].end, 480, 520);
            Assert.InRange(result.ResultDetiels[1].start, 1480, 1520);
            Assert.InRange(result.ResultDetiels[1].end, 1980, 2020);
        }

        [Fact]
        public async Task SpeechSynthesisDownloadsTheProducedFile()
        {
            var savePath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".wav");
            var service = new SpeechSynthesis();

            var result = await service.DoConvertAsync(new SpeechSynthesisRequestArgs(savePath, "hello world") { Format = "wav" }, "token");

            Assert.Equal(ResultStatue.Success, result.ResultStatue);
            Assert.Equal(savePath, result.ResultDetiels);
            var audio = File.ReadAllBytes(savePath);
            Assert.Equal("RIFF", Encoding.ASCII.GetString(audio, 0, 4));
            Assert.True(audio.Length > 16000 * 2, "under a second of audio");
        }

        [Fact]
        public async Task AccompanimentExtractionGivesBothTracks()
        {
            // Left = voice + music, right = voice - music.
            var file = Wav(2, 1, (i, c) => (Tone(i, 300) + (c == 0 ? 1 : -1) * Tone(i, 1000)) / 2);

            var result = await new ExtractAccompaniment().DoConvertAsync(new ExtractAccompanimentRequestArgs(file), "token");

            Assert.Equal(ResultStatue.Success, result.ResultStatue);
            var name = Path.GetFileNameWithoutExtension(file);
            Assert.Equal(new[] { name + "_vocals.mp3", name + "_accompaniment.mp3" }, result.ResultDetiels.Select(f => f.filename));
            Assert.All(result.ResultDetiels, f => Assert.StartsWith(CloudApiServer.CloudApiServer.Shared.BaseAddress, f.file));
        }

        [Fact]
        public async Task FailuresAreReported()
        {
            // The server refuses an unknown voice: no task is created.
            var refused = await new SpeechSynthesis().DoConvertAsync(new SpeechSynthesisRequestArgs(Path.GetTempFileName(), "hello") { Voice = "nobody" }, "token");
            Assert.Equal(ResultStatue.Failed, refused.ResultStatue);

            // The task runs and fails: the input is not audio.
            var text = Path.GetTempFileName();
            File.WriteAllText(text, "not audio");
            var failed = await new ExtractAccompaniment().DoConvertAsync(new ExtractAccompanimentRequestArgs(text), "token");
            Assert.Equal(ResultStatue.TaskFiled, failed.ResultStatue);

            // Input the services check before sending anything.
            var missing = await Assert.ThrowsAsync<Exception>(() => new SpeechRecognition().DoConvertAsync(new SpeechRecognitionRequestArgs("missing.wav", "en-US")));
            Assert.Equal("file empty.", missing.Message);
            var empty = await new SpeechSynthesis().DoConvertAsync(new SpeechSynthesisRequestArgs(Path.GetTempFileName(), ""));
            Assert.Equal(ResultStatue.ParamError, empty.ResultStatue);
        }
    }
}
