using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;

namespace Zenvitor.ScreenRecorderPro3.Tests
{
    /// <summary>
    /// The file list's jobs (Models/VideoProcessing) run with the ffmpeg program, which the program
    /// takes from beside itself as ffmpeg.exe, on small recordings made here with and without sound.
    /// </summary>
    public class VideoJobTests : IDisposable
    {
        private readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "videojobs-" + Guid.NewGuid().ToString("N"))).FullName;

        public VideoJobTests()
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ffmpeg.exe");
            if (!File.Exists(exe))
                Run("ln", "-sf " + Environment.GetEnvironmentVariable("PATH").Split(':').Select(d => Path.Combine(d, "ffmpeg")).First(File.Exists) + " \"" + exe + "\"");
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        private static string Run(string program, string arguments)
        {
            using (var process = Process.Start(new ProcessStartInfo(program, arguments) { UseShellExecute = false, RedirectStandardOutput = true }))
            {
                string output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                return output;
            }
        }

        private string Recording(string name, int seconds, bool withSound, string size = "160x120")
        {
            string file = Path.Combine(dir, name);
            Run("ffmpeg", "-v error -f lavfi -i testsrc=size=" + size + ":rate=10" + (withSound ? " -f lavfi -i sine" : "") + " -t " + seconds + " -pix_fmt yuv420p -y \"" + file + "\"");
            return file;
        }

        private static double Seconds(string file)
        {
            return double.Parse(Run("ffprobe", "-v error -show_entries format=duration -of csv=p=0 \"" + file + "\""), CultureInfo.InvariantCulture);
        }

        private static bool HasSound(string file)
        {
            return Run("ffprobe", "-v error -show_entries stream=codec_type -of csv=p=0 \"" + file + "\"").Contains("audio");
        }


        /// <summary>
        /// Titles (VideoConverter: the title clip, made with silence, then the export) and merge
        /// (VideoMerge, which takes list entries, WPF objects that Mono cannot load) join their
        /// parts' sound the same way; here a recording without sound follows one with.
        /// </summary>
        [Fact]
        public void TitlesJoinAClipWithSoundAndARecordingWithout()
        {
            var parts = new List<string> { Recording("title.mp4", 3, true), Recording("silent.mp4", 2, false) };
            string titled = Path.Combine(dir, "titled.mp4");

            Assert.True(new VideoConverter().Concat(parts, titled, 5));

            Assert.Equal(5, Seconds(titled), 0);
            Assert.True(HasSound(titled));
        }

        private static void Wait(VideoJob job)
        {
            for (int i = 0; i < 1200 && job.State == ConvertState.Coverting; i++)
                Thread.Sleep(100);
        }

        /// <summary>
        /// The edit view hands its watermark layer as drawn on screen (here at half the video's
        /// size): a mark in its lower right corner lands in the exported video's lower right corner.
        /// </summary>
        [Fact]
        public void ExportStretchesTheWatermarkLayerOverTheVideo()
        {
            string source = Path.Combine(dir, "black.mp4");
            Run("ffmpeg", "-v error -f lavfi -i color=black:size=320x240:rate=10 -t 2 -pix_fmt yuv420p -y \"" + source + "\"");
            var layer = new MemoryStream();
            using (var image = new System.Drawing.Bitmap(160, 120))
            {
                using (var g = System.Drawing.Graphics.FromImage(image))
                    g.FillRectangle(System.Drawing.Brushes.White, 80, 60, 80, 60);
                image.Save(layer, System.Drawing.Imaging.ImageFormat.Png);
            }
            var converter = new VideoConverter { SrcFile = source, DstFile = Path.Combine(dir, "marked.mp4"), EndTime = 2000, VideoWidth = 320, VideoHeight = 240, WatermarkImageStream = layer };

            converter.StartConvert();
            Wait(converter);

            // (its state ends Errored under Mono: deleting the layer's temporary file reaches
            // FileDirectoryHelper, whose start reads Windows' system folder)
            string frame = Path.Combine(dir, "frame.png");
            Run("ffmpeg", "-v error -ss 1 -i \"" + converter.DstFile + "\" -frames:v 1 -y \"" + frame + "\"");
            using (var picture = new System.Drawing.Bitmap(frame))
                Assert.True(picture.GetPixel(280, 210).G > 200);
        }

        /// <summary>
        /// The file list's double-click (VideoEditWindowViewModel, WPF) starts the player only when
        /// its state reads 0: so it must after Stop, else a stopped recording never plays again.
        /// </summary>
        [Fact]
        public void AStoppedPlayerReadsAsTheStateTheListsDoubleClickStarts()
        {
            var player = new VideoPlayer();
            player.Initialize(Recording("played.mp4", 2, false));
            player.Start(false);
            Assert.Equal(2, player.GetWXFfplayState());

            player.Stop();

            Assert.Equal(0, player.GetWXFfplayState());
            player.Dispose();
        }

        /// <summary>
        /// The list's sound export hands the video's size with an .mp3 name: its progress (ffmpeg's
        /// "size=" lines) climbs in steps on the sound tick.
        /// </summary>
        [Fact]
        public void SoundExportProgressClimbsInSteps()
        {
            string source = Path.Combine(dir, "talk.mkv");
            Run("ffmpeg", "-v error -f lavfi -i testsrc=size=32x32:rate=1 -f lavfi -i sine -t 300 -pix_fmt yuv420p -c:a pcm_s16le -y \"" + source + "\"");
            var converter = new VideoConverter { SrcFile = source, DstFile = Path.Combine(dir, "talk.mp3"), EndTime = 300000, VideoWidth = 32, VideoHeight = 32, VideoBitrate = 4000, VideoFps = 1 };
            var ticks = new List<long>();
            converter.ConvertAudioTick += (done, total) => ticks.Add(done * 100 / total);

            converter.StartConvert();
            Wait(converter);

            Assert.Equal(ConvertState.Completed, converter.State);
            Assert.Contains(ticks, t => t > 0 && t < 100);
            Assert.Equal(100, ticks.Last());
        }

        /// <summary>A watermark removed in the picture's lower right corner (the edit view lets its area reach the edge).</summary>
        [Fact]
        public void ExportRemovesAWatermarkAtTheFramesEdge()
        {
            var converter = new VideoConverter { SrcFile = Recording("logo.mp4", 2, true, "320x240"), DstFile = Path.Combine(dir, "clean.mp4"), EndTime = 2000, VideoWidth = 320, VideoHeight = 240, RemoveRound = "0.75,0.75,0.25,0.25" };

            converter.StartConvert();
            Wait(converter);

            Assert.Equal(ConvertState.Completed, converter.State);
            Assert.Equal(2, Seconds(converter.DstFile), 0);
        }

        /// <summary>The edit view writes the area with a decimal point in every culture.</summary>
        [Fact]
        public void ExportReadsTheRemovedAreaWhereTheDecimalSeparatorIsAComma()
        {
            var culture = CultureInfo.CurrentCulture;
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                var converter = new VideoConverter { SrcFile = Recording("logo.mp4", 2, true, "320x240"), DstFile = Path.Combine(dir, "clean.mp4"), EndTime = 2000, VideoWidth = 320, VideoHeight = 240, RemoveRound = "0.75,0.75,0.25,0.25" };

                converter.StartConvert();
                Wait(converter);

                Assert.Equal(ConvertState.Completed, converter.State);
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
            }
        }

        /// <summary>The main list gives no size: the parts take the first file's.</summary>
        [Fact]
        public void MainListMergeScalesThePartsToTheFirstFilesSize()
        {
            var parts = new List<string> { Recording("wide.mp4", 2, true, "640x360"), Recording("small.mp4", 1, true, "320x240") };
            string merged = Path.Combine(dir, "merged.mp4");

            Assert.True(new VideoMerge(null, "").Merge(parts, merged, 3));
            Assert.Equal("640,360", Run("ffprobe", "-v error -show_entries stream=width,height -of csv=p=0 \"" + merged + "\"").Trim());
            Assert.Equal(3, Seconds(merged), 0);
        }

        /// <summary>The file list passes its duration in milliseconds: progress climbs in steps to 100.</summary>
        [Fact]
        public void CompressionProgressReachesTheEndInSteps()
        {
            var compressor = new VideoCompressor(Recording("long.mp4", 65, false, "1280x720"), 0, 10, 0, 65000L);
            var ticks = new List<int>();
            compressor.ConvertTick += ticks.Add;

            compressor.Compress(Path.Combine(dir, "compressed.mp4"), 2, 0);
            Wait(compressor);

            Assert.Equal(ConvertState.Completed, compressor.State);
            Assert.Contains(ticks, t => t > 0 && t < 100);
            Assert.Equal(100, ticks.Last());
        }

        /// <summary>
        /// A recording's list entry holds its bitrate as recorded (Rec.Option.VideoBitrate, kbps):
        /// high quality compresses it to 70 % of that (not of 2000 bits per second).
        /// </summary>
        [Fact]
        public void CompressionLowersTheListEntrysBitrate()
        {
            string source = Path.Combine(dir, "noise.mp4");
            Run("ffmpeg", "-v error -f lavfi -i nullsrc=s=320x240:r=10,geq=random(1)*255:128:128 -t 3 -pix_fmt yuv420p -b:v 2000k -y \"" + source + "\"");
            var compressor = new VideoCompressor(source, 0, 10, 2000, 3000L);
            string compressed = Path.Combine(dir, "compressed.mp4");

            compressor.Compress(compressed, 0, 0);
            Wait(compressor);

            Assert.Equal(ConvertState.Completed, compressor.State);
            Func<string, long> bitrate = f => long.Parse(Run("ffprobe", "-v error -select_streams v -show_entries stream=bit_rate -of csv=p=0 \"" + f + "\"").Trim());
            Assert.InRange(bitrate(compressed), 500000, bitrate(source));
        }

        /// <summary>The main list passes no duration (0); the trial compresses its first minute only.</summary>
        [Fact]
        public void TrialCompressionKeepsTheTrialPartWhenNoDurationIsGiven()
        {
            var compressor = new VideoCompressor(Recording("long.mp4", 65, true), 0, 10, 0, 0L);
            string compressed = Path.Combine(dir, "compressed.mp4");

            compressor.Compress(compressed, 2, 1);
            Wait(compressor);

            Assert.Equal(ConvertState.Completed, compressor.State);
            Assert.Equal(60, Seconds(compressed), 0);
        }
    }
}
