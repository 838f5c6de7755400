using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Xunit;
using Zenvitor.Infrastructure.Extension;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.Profiles;

namespace Zenvitor.Media.Editing.Tests
{
    // Mono has no PresentationCore, so what holds or reaches WPF brushes and images (EditeOperate,
    // DescriptionVideo, AssCommon, SubtitleInfo, the track items' timelines) cannot run here.
    public class MediaEditingTests
    {
        private static List<string> CaptureErrors(Action action)
        {
            var errors = new List<string>();
            Log.WriteLog handler = errors.Add;
            Log.LogErrorEvent += handler;
            try { action(); } finally { Log.LogErrorEvent -= handler; }
            return errors;
        }

        [Fact]
        public void CheckInputMedia_FillsTheTaskFromAProbedClip_AndRejectsOtherFiles()
        {
            var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
            var clip = Path.Combine(dir, "clip.mp4");
            Process.Start(new ProcessStartInfo("ffmpeg", $"-v error -f lavfi -i testsrc=size=320x240:rate=25 -f lavfi -i sine=sample_rate=44100 -t 2 -shortest -y \"{clip}\"") { UseShellExecute = false }).WaitForExit();
            var task = new ConvertTask(clip);

            Assert.Equal(0, ConvertTask.CheckInputMedia(task));
            Assert.Equal(new[] { 1, 1, 320, 240, 44100 }, new[] { task.VideoCount, task.AudioCount, task.in_reso_w, task.in_reso_h, task.in_samplerate });
            Assert.InRange(task.duration, 1900000, 2100000);
            Assert.Equal(25, task.in_framerate, 1);

            var text = Path.Combine(dir, "notes.txt");
            File.WriteAllText(text, "not media");
            Assert.Equal(-1, ConvertTask.CheckInputMedia(new ConvertTask(text)));
        }

        [Fact]
        public void CheckInputMedia_TakesTheContainersBitrateWhereTheStreamGivesNone()
        {
            // Compress aims below the source's video bitrate; an MKV states none for its stream.
            var clip = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".mkv");
            Process.Start(new ProcessStartInfo("ffmpeg", $"-v error -f lavfi -i testsrc=size=320x240:rate=25 -t 2 -c:v libx264 -y \"{clip}\"") { UseShellExecute = false }).WaitForExit();
            var task = new ConvertTask(clip);

            Assert.Equal(0, ConvertTask.CheckInputMedia(task));
            Assert.InRange(task.in_vbitrate, 50000, 1000000);
        }

        [Fact]
        public void Export_CommandFollowsTheEditorAndOutputSettings()
        {
            // As EditeOperate.Export and OutputMedia.SetTaskPara set up an mp4 export with a watermark.
            var editor = new MediaEditor(MediaType.VideoAudio, new ConvertTask());
            var task = editor.Out_Convert_task;
            task.out_file = "out.mp4";
            task.out_vcname = "libx264";
            task.out_reso_w = 1280;
            task.out_reso_h = 720;
            task.out_framerate = 25;
            task.out_vbitrate = 5451000;
            task.h264_profile = "high";
            task.h264_profile_level = "4.0";
            task.out_acname = "aac";
            task.out_abitrate = 256000;
            task.warter_img_path = "logo.png";
            task.Water_rect = new System.Drawing.Rectangle(10, 20, 100, 50);

            Assert.Equal(0, editor.Init_Source(false));
            Assert.Equal("ffmpeg.exe|-i|custom|-i|logo.png|-filter_complex|[1:v]scale=100:50[wm];[0:v][wm]overlay=10:20|-c:v|libx264|-s|1280x720|-r|25|-b:v|5451000|-profile:v|high|-level|4.0|-c:a|aac|-ar|44100|-ac|2|-b:a|256000|out.mp4|-y",
                string.Join("|", task.GetCmdargv()));

            // An audio output leaves the custom source without video, so no video is encoded.
            var audio = new MediaEditor(MediaType.Audio, new ConvertTask { out_file = "out.mp3", out_acname = "libmp3lame", out_channel_layout = "mono" });
            audio.Init_Source(false);
            Assert.Equal("ffmpeg.exe|-i|custom|-vn|-c:a|libmp3lame|-ar|44100|-ac|1|out.mp3|-y", string.Join("|", audio.Out_Convert_task.GetCmdargv()));
        }

        [Fact]
        public void MediaEditor_WithoutAudioOrVideo_ReportsAnErrorAndCannotInitSource()
        {
            MediaEditor editor = null;
            Assert.Equal(new[] { "out_media_type=Image" }, CaptureErrors(() => editor = new MediaEditor(MediaType.Image, new ConvertTask())));
            Assert.Equal(-1, editor.Init_Source(false));
        }

        [Fact]
        public void Timeline_EmptyUnlessAClipHasLength_AndAudioLengthIsTheLongestSplit()
        {
            Assert.False(TimelineBuilder.IfNotEmpty(new TimeLine()));
            // The placeholder an empty video track gets, spanning 0 to 0.
            Assert.False(TimelineBuilder.IfNotEmpty(new TimeLine { VideoTrack = new[] { new VideoContext(true) } }));
            Assert.True(TimelineBuilder.IfNotEmpty(new TimeLine { AudioTrack = new[] { new AudioContext { header = new MediaHeader(true) { end = 3 } } } }));

            AudioItem Clip(long microseconds, int split)
            {
                var item = new AudioItem { Splitindex = split };
                item.InnerClipTime.Clip_duration = microseconds;
                return item;
            }
            var track = new Model.AudioTrack { Items = new List<AudioItem> { Clip(3000000, 0), Clip(4000000, 0), Clip(5000000, 1) } };
            Assert.Equal(7f, track.GetTotalTime());
        }

        [Fact]
        public void ImageClip_CopiedThroughJson_BuildsItsMosaicWithNoRegions()
        {
            // The split and translation tools copy clips through JSON, which leaves MosaicRects out.
            var copy = JsonConvert.DeserializeObject<VideoImageItem>("{\"Angle\":90.0}");
            Assert.Equal(new RECTF[16], copy.BuildMosaicStruct());
            Assert.Equal(0, copy.BuildMosaicContextStruct().count);
        }

        [Fact]
        public void ClipTime_IgnoresNegativeTimes_AndDerivesDurationFromStop()
        {
            var time = new ClipTime { Start_time = 100, Stop_time = 400 };
            time.Start_time = -5;
            Assert.Equal(100, time.Start_time);
            Assert.Equal(300, time.Clip_duration);
            time.Clip_duration = 50;
            Assert.Equal(0, time.Stop_time);
            Assert.Equal(50, time.Clip_duration);
        }

        [Fact]
        public void OutputFormats_TakeCodecsAndRatesFromTheBuiltInProfiles()
        {
            var mp4 = new OutputFormatInfo(XmlProfiles.Instance.Profiles.First(p => p.Extension == "mp4"));
            Assert.Equal(new object[] { FormatType.Video, "libx264", 25m, 5451, "aac", 44100, "stereo", 256 },
                new object[] { mp4.FormatType, mp4.VideoEncoder, mp4.VideoFrameRate, mp4.VideoBitRate, mp4.AudioEncoder, mp4.AudioSampleRate, mp4.AudioChannel, mp4.AudioBitRate });

            var mp3 = new OutputFormatInfo(XmlProfiles.Instance.Profiles.First(p => p.Extension == "mp3"));
            Assert.Equal(new object[] { FormatType.Audio, null, "libmp3lame" }, new object[] { mp3.FormatType, mp3.VideoEncoder, mp3.AudioEncoder });
        }

        [Fact]
        public void FileSizes_SplitIntoValueAndUnit()
        {
            var size = FormatSizeOperate.FormatSizeFromByte(1536);
            Assert.Equal(1.5, size.Size);
            Assert.Equal(MathExt.FormatFileSizeUnit.KB, size.Unit);
            Assert.Equal(3, 3145728L.ToFileSizeFormatWithoutUnit(MathExt.FormatFileSizeUnit.MB));
        }
    }
}
