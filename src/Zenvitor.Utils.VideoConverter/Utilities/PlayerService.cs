using System;
using System.Collections.Concurrent;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.Utils.VideoConverter.UserControlConvert.Forms.NoActive;
using TrackBar = Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar;

namespace Zenvitor.Utils.VideoConverter.Utilities
{
    /// <summary>
    /// Connects each player picture box with an engine player and its control buttons: start,
    /// stop, step, loop, progress bar and text, volume.
    /// </summary>
    public static class PlayerService
    {
        public class PlayerComponents
        {
            public PlayerComponents(PictureBoxExFFMpeg picture)
            {
                Picture = picture;
            }

            public PictureBoxExFFMpeg Picture { get; }

            public ImageCheckBox ChkStart { get; set; }

            public ImageButton BtnStop { get; set; }

            public ImageRepeatButton BtnPrev { get; set; }

            public ImageRepeatButton BtnNext { get; set; }

            public ImageCheckBox ChkLoop { get; set; }

            public LabelEx LblProgress { get; set; }

            public TrackBar TrackProgress { get; set; }

            public ImageVolumeButton DrpbtnVolume { get; set; }
        }

        private class Player
        {
            public PlayerComponents Components;
            public VideoPlayClass Video;
            public ConversionTask Task;
            public bool Started;
            public FormPlayerWatermarkMask WatermarkMask;
        }

        private const double StepSeconds = 5;
        private static readonly ConcurrentDictionary<PictureBoxExFFMpeg, Player> Players = new ConcurrentDictionary<PictureBoxExFFMpeg, Player>();

        public static void Initialize(PlayerComponents components)
        {
            var picture = components.Picture;
            var player = new Player { Components = components, Video = new VideoPlayClass() };
            Players[picture] = player;
            player.Video.FrameSize = picture.ClientSize;
            player.Video.FrameReady += frame => picture.InvokeIfRequired(new Action(() =>
            {
                if (picture.IsDisposed || player.Task == null || player.Task.IsAudio) return;
                lock (CommonClass.pic_lock)
                    picture.Image = frame;
            }));
            player.Video.VideoPlayProgressEvent += (data, args) => picture.InvokeIfRequired(new Action(() => ShowProgress(player, data)));
            picture.SizeChanged += (sender, args) => player.Video.FrameSize = picture.ClientSize;
            picture.Disposed += (sender, args) =>
            {
                Players.TryRemove(picture, out _);
                player.Video.Dispose();
            };
            if (components.ChkStart != null)
                components.ChkStart.CheckedChanged += (sender, args) => SetPlay(picture, components.ChkStart.Checked);
            if (components.BtnStop != null)
                components.BtnStop.Click += (sender, args) => SetPlay(picture, null);
            if (components.BtnPrev != null)
                components.BtnPrev.Click += (sender, args) => Step(player, -StepSeconds);
            if (components.BtnNext != null)
                components.BtnNext.Click += (sender, args) => Step(player, StepSeconds);
            if (components.ChkLoop != null)
                components.ChkLoop.CheckedChanged += (sender, args) => player.Video.Loop = components.ChkLoop.Checked;
            if (components.TrackProgress != null)
                components.TrackProgress.ValueChanged += (sender, args) =>
                {
                    if (player.Video.Duration > 0)
                        player.Video.Seek_Bar(components.TrackProgress.Value / (player.Video.Duration * 1000));
                };
            if (components.DrpbtnVolume != null)
                components.DrpbtnVolume.PropertyChanged += (sender, args) => player.Video.Volume = components.DrpbtnVolume.Volume;
        }

        public static void SetTask(this PictureBoxExFFMpeg picture, ConversionTask task, bool play)
        {
            if (!Players.TryGetValue(picture, out var player)) return;
            if (!ReferenceEquals(player.Task, task))
            {
                player.Started = false;
                player.Task = task;
                player.Video.Open(task?.Task);
            }
            if (play) SetPlay(picture, true);
        }

        /// <summary>
        /// true plays, false pauses, null stops and rewinds.
        /// </summary>
        public static void SetPlay(PictureBoxExFFMpeg picture, bool? play)
        {
            if (!Players.TryGetValue(picture, out var player)) return;
            if (play == true)
            {
                player.Started = player.Video.Task != null;
                player.Video.Play();
            }
            else if (play == false)
                player.Video.Pause();
            else
            {
                player.Started = false;
                player.Video.Stop();
            }
            player.Components.ChkStart?.SetChecked(player.Video.IsPlaying, false);
        }

        /// <summary>
        /// Shows the task with other settings, e.g. the editor's unsaved edits, at the current
        /// position.
        /// </summary>
        public static void SetParameters(PictureBoxExFFMpeg picture, ConvertTask task)
        {
            if (Players.TryGetValue(picture, out var player))
                player.Video.Open(task, true);
        }

        public static void StopAll()
        {
            foreach (var picture in Players.Keys) SetPlay(picture, null);
        }

        /// <summary>
        /// The engine task being played or paused, or null when stopped.
        /// </summary>
        public static ConvertTask GetPlayingTask(this PictureBoxExFFMpeg picture)
        {
            return Players.TryGetValue(picture, out var player) && player.Started ? player.Video.Task : null;
        }

        public static VideoPlayClass GetVideoPlayClass(PictureBoxExFFMpeg picture)
        {
            return Players.TryGetValue(picture, out var player) ? player.Video : null;
        }

        /// <summary>
        /// Shows or closes the mask over the player on which the task's watermarks are placed.
        /// </summary>
        public static void EditWatermarks(PictureBoxExFFMpeg picture, bool edit)
        {
            if (!Players.TryGetValue(picture, out var player)) return;
            if (edit && player.WatermarkMask == null && player.Task != null && picture.IsHandleCreated)
            {
                player.WatermarkMask = new FormPlayerWatermarkMask(picture) { Enabled = true };
                player.WatermarkMask.WatermarksSource.DataSource = player.Task.WatermarksSource;
                player.WatermarkMask.Show();
            }
            else if (!edit && player.WatermarkMask != null)
            {
                player.WatermarkMask.Close();
                player.WatermarkMask = null;
            }
        }

        public static ConversionTask GetTask(this PictureBoxExFFMpeg picture) => Players.TryGetValue(picture, out var player) ? player.Task : null;

        /// <summary>
        /// Saves the frame at the player position, with the edits, as a PNG in the folder; returns
        /// its path, or null when there is no frame.
        /// </summary>
        public static string TakeSnapshot(this PictureBoxExFFMpeg picture, string directory)
        {
            if (!Players.TryGetValue(picture, out var player) || player.Video.Task == null || string.IsNullOrEmpty(directory)) return null;
            using (var frame = CommonClass.GetFrame(player.Video.Task, TimeSpan.FromSeconds(player.Video.Position), Size.Empty))
            {
                if (frame == null) return null;
                Directory.CreateDirectory(directory);
                var file = directory.GetValidPath($"{Path.GetFileNameWithoutExtension(player.Video.Task.in_file)}_{TimeSpan.FromSeconds(player.Video.Position):hhmmss}", ".png");
                frame.Save(file, ImageFormat.Png);
                return file;
            }
        }

        private static void Step(Player player, double seconds)
        {
            if (player.Video.Duration > 0)
                player.Video.Seek_Bar((player.Video.Position + seconds) / player.Video.Duration);
        }

        private static void ShowProgress(Player player, Progress_EventData data)
        {
            var track = player.Components.TrackProgress;
            if (track != null && !track.Capture)
            {
                track.SuspendValueChanged();
                track.MaxValue = (int)(data.duration * 1000);
                track.Value = (int)(data.currentTime * 1000);
                track.ResumeValueChanged(false);
            }
            if (player.Components.LblProgress != null)
                player.Components.LblProgress.Text = $"{TimeSpan.FromSeconds(Math.Floor(data.currentTime)):hh\\:mm\\:ss} / {TimeSpan.FromSeconds(Math.Floor(data.duration)):hh\\:mm\\:ss}";
            if (data.taskstate == Taskstate.Finish || data.taskstate == Taskstate.Stopped)
                player.Components.ChkStart?.SetChecked(false, false);
        }
    }
}
