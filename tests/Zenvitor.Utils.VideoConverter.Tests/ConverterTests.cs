using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reactive.Concurrency;
using System.Reactive.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;
using Zenvitor.Utils.VideoConverter;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Infrastructure.Containers;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.Utils.VideoConverter.UserControlConvert;
using Zenvitor.Utils.VideoConverter.UserControlConvert.Forms;
using Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls.OldStyle;
using Zenvitor.VideoConverter.Resources;
using TrackBar = Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Zenvitor.Utils.VideoConverter.Tests
{
    /// <summary>
    /// Small videos made with ffmpeg, and the host's part: settings, licence state and output
    /// folder.
    /// </summary>
    public class Media : IDisposable
    {
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "vc_tests_" + Guid.NewGuid().ToString("N"));
        public readonly Dictionary<string, object> Settings = new Dictionary<string, object>();
        public bool Registered = true;
        public string A, B, Long, Unknown, Bad;

        public Media()
        {
            // The host's first call, as in its Main: it opens this process's X connection before
            // GDI+ starts. GDI+ opens and closes a connection of its own at start; were that the
            // X server's only client, the server would reset and could drop the WinForms
            // connection that follows it ("Could not open display").
            Application.EnableVisualStyles();
            Directory.CreateDirectory(Dir);
            A = Make("a.mp4", "testsrc=size=160x120:rate=10:duration=3", 3);
            B = Make("b.mp4", "testsrc2=size=160x120:rate=10:duration=2", 2, 48000);
            Long = Make("long.mp4", "testsrc=size=160x120:rate=10:duration=60", 60);
            // Written as a live stream: the file tells no length.
            Unknown = Make("unknown.mkv", "testsrc=size=160x120:rate=10:duration=70", 70, 44100, "-live 1");
            Bad = Path.Combine(Dir, "bad.mp4");
            File.WriteAllText(Bad, "not a video");
            Initialization.Initialize();
            Initialization.SetCallbacks(() => Registered, name => null, name => Settings.TryGetValue(name, out var value) ? value : null, (name, value) => Settings[name] = value);
        }

        public string OutputDir()
        {
            var dir = Path.Combine(Dir, Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            Settings["ConvertOutputDir"] = dir;
            return dir;
        }

        private string Make(string name, string video, int seconds, int sampleRate = 44100, string options = "")
        {
            var file = Path.Combine(Dir, name);
            Run("ffmpeg", $"-v error -f lavfi -i {video} -f lavfi -i sine=duration={seconds}:sample_rate={sampleRate} -c:v mpeg4 -c:a aac -shortest {options} -y \"{file}\"");
            return file;
        }

        public static string Run(string program, string arguments)
        {
            using (var process = Process.Start(new ProcessStartInfo(program, arguments) { UseShellExecute = false, RedirectStandardOutput = true }))
            {
                var output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                return output.Trim();
            }
        }

        /// <summary>
        /// Video codec, size and duration in seconds, read by ffprobe.
        /// </summary>
        public static (string codec, string size, double seconds) Probe(string file)
        {
            var stream = Run("ffprobe", $"-v error -select_streams v:0 -show_entries stream=codec_name,width,height -of csv=p=0 \"{file}\"").Split(',');
            var seconds = double.Parse(Run("ffprobe", $"-v error -show_entries format=duration -of csv=p=0 \"{file}\""), CultureInfo.InvariantCulture);
            return (stream[0], stream.Length > 2 ? stream[1] + "x" + stream[2] : null, seconds);
        }

        /// <summary>
        /// Each stream's duration in seconds, video first.
        /// </summary>
        public static double[] StreamSeconds(string file)
        {
            return Run("ffprobe", $"-v error -show_entries stream=duration -of csv=p=0 \"{file}\"").Split('\n').Select(line => double.Parse(line, CultureInfo.InvariantCulture)).ToArray();
        }

        public void Dispose()
        {
            try { Directory.Delete(Dir, true); } catch { }
        }
    }

    public class ConverterTests : IClassFixture<Media>
    {
        private readonly Media _media;

        public ConverterTests(Media media)
        {
            _media = media;
            UseProfile("AVI", new ProfileVideo { Codec = "MPEG-4", Width = "96", Height = "64" }, new ProfileAudio { Codec = "MP3" });
            Parameters.CurrentIsMerge = false;
            _media.Registered = true;
        }

        private static ConversionParameters Parameters => Singleton<ConversionParameters>.Instance;

        private static void UseProfile(string name, ProfileVideo video, ProfileAudio audio)
        {
            var profile = Parameters.Profiles.First(item => item.Name == name);
            Parameters.CurrentProfile = new Profile(profile) { Presets = new[] { new ProfilePreset { Name = "test", Video = video, Audio = audio } } };
        }

        private static Tuple<Tuple<string, string>[], Tuple<bool?, string>> Convert(params ConversionTask[] tasks)
        {
            return Parameters.StartConvertAll(tasks).Timeout(TimeSpan.FromMinutes(2)).Wait();
        }

        private static T Field<T>(object owner, string name) => (T)owner.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner);

        private static void Pump(Func<bool> done, int seconds = 30)
        {
            var until = DateTime.Now.AddSeconds(seconds);
            while (!done() && DateTime.Now < until)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
        }

        [Fact]
        public void AddFiles_ListsMediaWithTheirInfoAndDropsTheRest()
        {
            using (var form = new Form { Width = 1280, Height = 700 })
            {
                var control = new UserControlConvert.UserControlConvert { Dock = DockStyle.Fill };
                form.Controls.Add(control);
                form.Show();
                var count = 0;
                control.JobsCountChanged += (sender, args) => count = args.NewData;
                control.AddFiles(new[] { _media.A, _media.B, _media.Bad });
                Pump(() => count == 2);

                Assert.Equal(2, count);
                var tasks = Field<BindingSource>(control, "conversionTaskBindingSource").OfType<ConversionTask>().ToList();
                var a = tasks.Single(task => task.FileInfo.FullName == _media.A);
                Assert.Equal("MP4", a.InFormat);
                Assert.Equal("160x120", a.InResolution);
                Assert.Equal(3, a.InDuration.TotalSeconds, 0);
                Assert.Equal(2, tasks.Single(task => task.FileInfo.FullName == _media.B).InDuration.TotalSeconds, 0);
                Assert.DoesNotContain(tasks, task => task.FileInfo.FullName == _media.Bad);
                // A row is painted on the grid's cell colours (black where they were left out).
                var grid = Field<DataGridView>(control, "dgvConversions");
                using (var bitmap = new Bitmap(grid.Width, grid.Height))
                {
                    grid.DrawToBitmap(bitmap, new Rectangle(Point.Empty, bitmap.Size));
                    Assert.True(bitmap.GetPixel(170, 5).R > 200);
                }
                tasks.ForEach(task => task.Dispose());
            }
        }

        [Fact]
        public void UnsupportedInput_IsNotValidMedia()
        {
            var task = ConversionTask.Create(_media.Bad, false);
            Assert.False(task.IsValidMedia());
            Assert.Null(task.Task);
        }

        [Fact]
        public void Convert_WritesTheProfilesFormatAndSizeIntoTheOutputFolder()
        {
            var dir = _media.OutputDir();
            var task = ConversionTask.Create(_media.A, false);
            var result = Convert(task);

            var output = result.Item1.Single().Item2;
            Assert.Equal(dir, Path.GetDirectoryName(output));
            Assert.Equal(".avi", Path.GetExtension(output));
            var probe = Media.Probe(output);
            Assert.Equal("mpeg4", probe.codec);
            Assert.Equal("96x64", probe.size);
            Assert.Equal(3, probe.seconds, 0);
        }

        [Fact]
        public void Convert_Unregistered_KeepsTheTrialPartOnly()
        {
            _media.OutputDir();
            _media.Registered = false;
            var result = Convert(ConversionTask.Create(_media.A, false));

            Assert.InRange(Media.Probe(result.Item1.Single().Item2).seconds, 0.8, 1.1);
        }

        [Fact]
        public void Convert_Unregistered_CutsAFileOfUnknownLengthAtTheTrialMaximum()
        {
            _media.OutputDir();
            _media.Registered = false;
            var task = ConversionTask.Create(_media.Unknown, false);
            Assert.Equal(TimeSpan.Zero, task.InDuration);

            Assert.InRange(Media.Probe(Convert(task).Item1.Single().Item2).seconds, 59.5, 60.5);
        }

        [Fact]
        public void Merge_JoinsTheConvertedFilesIntoOne()
        {
            var dir = _media.OutputDir();
            Parameters.CurrentIsMerge = true;
            var result = Convert(ConversionTask.Create(_media.A, false), ConversionTask.Create(_media.B, false));

            Assert.True(result.Item2.Item1);
            Assert.Equal(Path.Combine(dir, "a_Merged.avi"), result.Item2.Item2);
            Assert.Equal(5, Media.Probe(result.Item2.Item2).seconds, 0);
            // b's sound is 48 kHz, a's 44.1 kHz: the joined sound lasts as long as the picture.
            var seconds = Media.StreamSeconds(result.Item2.Item2);
            Assert.InRange(seconds[1], seconds[0] - 0.1, seconds[0] + 0.1);
        }

        [Fact]
        public void Merge_Cancelled_KeepsTheConvertedFiles()
        {
            var dir = _media.OutputDir();
            Parameters.CurrentIsMerge = true;
            using (var owner = new Form())
            using (var timer = new System.Windows.Forms.Timer { Interval = 10 })
            {
                owner.Show();
                // The merge dialog is cancelled as soon as it shows.
                timer.Tick += (sender, args) => Application.OpenForms.OfType<Controls.Forms.FormProgress>().ToList().ForEach(dialog => dialog.DialogResult = DialogResult.Cancel);
                timer.Start();
                Tuple<Tuple<string, string>[], Tuple<bool?, string>> result = null;
                Parameters.StartConvertAll(new[] { ConversionTask.Create(_media.A, false), ConversionTask.Create(_media.B, false) }, ownerForMerge: owner).Subscribe(r => result = r);
                Pump(() => result != null, 120);
                Pump(() => false, 1);

                Assert.Null(result.Item2.Item1);
                var temp = Assert.Single(Directory.GetDirectories(dir, "temp_*"));
                Assert.Equal(2, Directory.GetFiles(temp, "*.avi").Length);
            }
        }

        [Fact]
        public void ProfileDropDown_ChoosesTheFormatAndPreset()
        {
            UseProfile("MP4", new ProfileVideo { Codec = "H.264" }, new ProfileAudio { Codec = "AAC" });
            using (var form = new Form())
            {
                var control = new UserControlConvert.UserControlConvert { Dock = DockStyle.Fill };
                form.Controls.Add(control);
                form.Show();
                var button = Field<ImageDropDownButton>(control, "drpbtnProfile");
                button.ShowDropDown();
                Pump(() => button.DropDownMenu.Visible, 5);
                var selector = ((Popup)button.DropDownMenu).Content;
                Field<ListBox>(selector, "_listProfiles").SelectedItem = Parameters.Profiles.First(profile => profile.Name == "AVI");
                var presets = Field<ListBox>(selector, "_listPresets");
                presets.SelectedItem = presets.Items.OfType<ProfilePreset>().First(preset => preset.Video?.Width == "640");
                typeof(Control).GetMethod("OnClick", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(presets, new object[] { EventArgs.Empty });

                Assert.Equal("AVI", Parameters.CurrentProfile.Name);
                Assert.Equal("480", Parameters.CurrentProfile.Presets.Single().Video.Height);
                // The button's label follows the choice.
                Assert.StartsWith("AVI - 640x480", button.Text);
            }
        }

        [Fact]
        public void SizeDialog_OffersTheRangeAtTheSourceFrameRate()
        {
            UseProfile("AVI", new ProfileVideo { Codec = "MPEG-4", Width = "1920", Height = "1080" }, new ProfileAudio { Codec = "MP3" });
            var task = ConversionTask.Create(_media.A, false);
            using (var form = new Form())
            {
                var control = new UserControlConvert.UserControlConvert { Dock = DockStyle.Fill };
                form.Controls.Add(control);
                form.Show();
                double max = 0;
                EventHandler idle = (sender, args) =>
                {
                    var dialog = Application.OpenForms.OfType<FormConvertSizeLimit>().FirstOrDefault();
                    if (dialog == null) return;
                    max = dialog.CustomSizeMax;
                    dialog.Close();
                };
                Application.Idle += idle;
                typeof(UserControlConvert.UserControlConvert).GetMethod("SetTaskSize", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(control, new object[] { task });
                Application.Idle -= idle;

                // 1920x1080 at a's 10 fps and 0.5 bits a pixel, with 128 kbps of sound, for 3 s.
                Assert.Equal(4, max);
            }
            task.Dispose();
        }

        [Fact]
        public void Stop_EndsARunningConversionWithoutOutput()
        {
            var dir = _media.OutputDir();
            UseProfile("MP4", new ProfileVideo { Codec = "H.264", Width = "640", Height = "480" }, new ProfileAudio { Codec = "AAC" });
            var task = ConversionTask.Create(_media.Long, false);
            var results = Parameters.StartConvertAll(new[] { task }).Replay();
            results.Connect();
            SpinWait.SpinUntil(() => task.Progress > 0, TimeSpan.FromSeconds(30));
            Parameters.StopConvertAll();
            var result = results.Timeout(TimeSpan.FromSeconds(30)).Wait();

            Assert.True(Parameters.IsLastCanceled);
            Assert.Null(result.Item1.Single().Item2);
            Assert.Empty(Directory.GetFiles(dir, "*", SearchOption.AllDirectories));
        }

        [Fact]
        public void Editor_TrimAndCrop_AreConverted()
        {
            _media.OutputDir();
            UseProfile("AVI", new ProfileVideo { Codec = "MPEG-4" }, new ProfileAudio { Codec = "MP3" });
            var task = ConversionTask.Create(_media.A, false);
            using (var owner = new Form())
            using (var editor = new FormEditor(task))
            {
                owner.Show();
                editor.Show(owner);
                Pump(() => editor.Visible, 5);
                Field<TrackBar>(editor, "trackPlayerProgress").ClipRanges.Add(new ClipRange { Left = 1000, Right = 2500, Selected = true });
                Field<ImageComboBox>(editor, "cmbAdjustAspectRatio").SelectedItem = Languages.Get("croparea_size", false);
                Field<ImageCheckBox>(editor, "chkAdjustCrop").Checked = true;
                Field<UpDownBoxLong>(editor, "udAdjustTargetW").Value = 120;
                Field<UpDownBoxLong>(editor, "udAdjustTargetH").Value = 40;
                Field<ImageCheckBox>(editor, "chkAdjustCrop").Checked = false;
                Field<ImageButton>(editor, "btnOK").PerformClick();
                Pump(() => !editor.Visible, 5);
            }

            Assert.Equal(new System.Drawing.Rectangle(0, 0, 120, 40), task.Task.crop_rect);
            var probe = Media.Probe(Convert(task).Item1.Single().Item2);
            Assert.Equal("160x52", probe.size);
            Assert.InRange(probe.seconds, 1.3, 1.8);
        }

        [Fact]
        public void Editor_TrimmedSubtitles_KeepTheSourcesTimes()
        {
            _media.OutputDir();
            var subtitles = Path.Combine(_media.Dir, "early.srt");
            File.WriteAllText(subtitles, "1\n00:00:00,000 --> 00:00:01,000\nHELLO\n");
            var task = ConversionTask.Create(_media.A, false);
            task.Task.clip_time_list = new List<Zenvitor.Media.FFMpeg.ClipInfo> { new Zenvitor.Media.FFMpeg.ClipInfo { clip_start = 1500000, clip_duration = 1500000 } };
            var plain = FirstFrame(Convert(task).Item1.Single().Item2);
            task.Task.sub_info = new Zenvitor.Media.FFMpeg.SubtitleInfo { subtitles_path = subtitles };

            Assert.Equal(plain, FirstFrame(Convert(task).Item1.Single().Item2));
        }

        [Fact]
        public void Convert_DrawsTheWatermarksIntoTheVideo()
        {
            _media.OutputDir();
            var task = ConversionTask.Create(_media.A, false);
            var plain = FirstFrame(Convert(task).Item1.Single().Item2);
            task.WatermarksSource.Add(new Watermark { Type = Watermark.WatermarkType.Text, Text = "Zenvitor", Rectangle = new System.Drawing.RectangleF(0, 0, 1, 1) });
            var marked = FirstFrame(Convert(task).Item1.Single().Item2);

            Assert.NotEqual(plain, marked);
        }

        /// <summary>
        /// The drop-downs Mono has open (its ToolStripManager keeps them; .NET has no such list).
        /// </summary>
        private static Popup OpenPopup()
        {
            var strips = (IEnumerable<WeakReference>)typeof(ToolStripManager).GetField("toolstrips", BindingFlags.Static | BindingFlags.NonPublic).GetValue(null);
            return strips.Select(strip => strip.Target).OfType<Popup>().Single(popup => popup.Visible);
        }

        [Fact]
        public void TrackChoices_ListTheTasksOwnFileOnce()
        {
            var subtitles = Path.Combine(_media.Dir, "a.srt");
            File.WriteAllText(subtitles, "1\n00:00:00,000 --> 00:00:01,000\nHello\n");
            var task = ConversionTask.Create(_media.A, false);
            // A file chosen earlier, as the drop-downs' "open" entries store it: in the task's
            // history, and as its current sound or subtitles.
            var audio = new Zenvitor.VideoConverter.Resources.ExternalAudioInfo { AudioPath = _media.B, Duration = 2000000 };
            task.AudiosHistory[new ProfileAudio(audio)] = null;
            task.Task.external_audioinfo = (Zenvitor.Media.FFMpeg.ExternalAudioInfo)audio;
            var subtitle = new Zenvitor.VideoConverter.Resources.SubtitleInfo { SubtitlesPath = subtitles };
            task.SubtitlesHistory[new ProfileSubtitle(subtitle)] = null;
            task.Task.sub_info = (Zenvitor.Media.FFMpeg.SubtitleInfo)subtitle;
            using (var form = new Form { Width = 1280, Height = 700 })
            {
                var control = new UserControlConvert.UserControlConvert { Dock = DockStyle.Fill };
                form.Controls.Add(control);
                form.Show();
                foreach (var method in new[] { "SetTaskAudio", "SetTaskSubtitle" })
                {
                    typeof(UserControlConvert.UserControlConvert).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(control, new object[] { task, new System.Drawing.Rectangle(10, 10, 100, 20) });
                    var popup = OpenPopup();
                    var list = (ListBox)popup.Content;
                    var items = list.Items.OfType<object>().Select(list.GetItemText).ToList();

                    Assert.Equal(0, list.SelectedIndex);
                    Assert.Single(items, item => item == (method == "SetTaskAudio" ? "b.mp4" : "a.srt"));
                    popup.Close();
                }
            }
            task.Dispose();
        }

        private byte[] FirstFrame(string video)
        {
            var frame = Path.Combine(_media.Dir, Guid.NewGuid().ToString("N") + ".bmp");
            Media.Run("ffmpeg", $"-v error -i \"{video}\" -frames:v 1 -y \"{frame}\"");
            return File.ReadAllBytes(frame);
        }
    }

    public class RuleTests
    {
        [Theory]
        [InlineData(640, 480, 16 / 9d, 0, 60, 640, 360)]
        [InlineData(160, 120, 3d, 0, 34, 160, 52)]
        [InlineData(100, 100, 0.5, 25, 0, 50, 100)]
        public void GetCropRect_FitsTheRatioCentredWithEvenSides(int width, int height, double ratio, int x, int y, int w, int h)
        {
            var rect = new System.Drawing.Rectangle();
            Zenvitor.Media.FFMpeg.CommonClass.GetCropRect(ref rect, width, height, ratio);
            Assert.Equal(new System.Drawing.Rectangle(x, y, w, h), rect);
        }

        [Fact]
        public void TypedTime_IsReadAsHoursMinutesSeconds()
        {
            using (var box = new UpDownBoxTime { MaxValue = long.MaxValue, SetValueOnTextChanged = true })
            {
                box.Controls.OfType<TextBox>().Single().Text = "1:02:03";

                Assert.Equal(3723000, box.Value);
            }
        }

        [Fact]
        public void TypedDecimal_IsReadBackInACommaCulture()
        {
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                using (var box = new UpDownBoxDouble { DecimalPlaces = 1, MaxValue = 1000, Value = 1.5 })
                {
                    // A zero typed after the value shown.
                    box.Controls.OfType<TextBox>().Single().Text += "0";

                    Assert.Equal(1.5, box.Value);
                }
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        private class PaintDepthList : ImageListBox
        {
            private int _depth;
            public int MaxDepth;

            protected override void OnPaint(PaintEventArgs e)
            {
                MaxDepth = Math.Max(MaxDepth, ++_depth);
                // Stops a paint that paints itself again, as setting BackColor does on Mono.
                if (_depth < 3) base.OnPaint(e);
                _depth--;
            }
        }

        [Fact]
        public void ListDropDown_PaintsOnceARefresh()
        {
            using (var form = new Form())
            {
                var list = new PaintDepthList { Dock = DockStyle.Fill };
                list.Items.AddRange(new object[] { "1: aac", ProfileAudio.Empty });
                form.Controls.Add(list);
                form.Show();
                list.Refresh();
                list.MaxDepth = 0;
                list.Refresh();

                Assert.Equal(1, list.MaxDepth);
            }
        }

        [Fact]
        public void ButtonCheckBox_DisabledAndChecked_ShowsTheDisabledCheckedBackground()
        {
            using (var form = new Form())
            {
                var box = new WImageCheckBox { Appearance = Appearance.Button, Checked = true, DisableBackColor = Color.Gray, DisableCheckedBackColor = Color.Black, Size = new Size(40, 20) };
                form.Controls.Add(box);
                form.Show();
                box.Disabled = true;
                box.Size = new Size(60, 20);

                Assert.Same(box.BackgroundDisableCheckedImage, box.BackgroundImage);
            }
        }

        [Fact]
        public void ControlScheduler_DropsWorkForAWindowWithoutHandle()
        {
            using (var control = new Control())
            {
                var ran = false;
                new ControlSchedulerEx(control).Schedule(() => ran = true);

                Assert.False(ran);
            }
        }

        [Fact]
        public void SortableList_TakesChangesAfterDeserialization()
        {
            var list = new SortableBindingList<string> { "a.mp4" };
            var formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
            using (var stream = new MemoryStream())
            {
                formatter.Serialize(stream, list);
                stream.Position = 0;
                var copy = (SortableBindingList<string>)formatter.Deserialize(stream);
                copy.Add("b.mp4");

                Assert.Equal(new[] { "a.mp4", "b.mp4" }, copy);
            }
        }

        [Fact]
        public void OutputSize_SetsTheVideoBitrateThatFillsIt()
        {
            var info = new OutputMediaFileInfo { Width = 640, Height = 480, Framerate = 25, Duration = 60, Audio_bitrate = 128 };
            info.OutputSize = 10;

            Assert.Equal(1237, info.Video_bitrate);
            Assert.Equal(10, info.OutputSize, 1);
        }
    }
}
