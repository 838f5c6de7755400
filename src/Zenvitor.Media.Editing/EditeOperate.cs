/*
 * Builds an OutputMedia from video, audio and subtitle items and either hands its preview task to
 * player slot 1 or exports it through the native media library. Settings held on the shared
 * instance (render size, audio frame size, watermark path and rectangle) go into every media
 * object it builds. Export runs its steps in a set order on a background task: it loads the
 * timeline, registers the native progress callback, sets the task parameters and initialises the
 * source. It runs the joined FFmpeg arguments only when initialisation returns 0 and the timeline
 * is not empty. Progress reaches callers through ExportProgressChanged.
 */
using Zenvitor.Media.Editing.Extension;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.Profiles;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using Size = System.Windows.Size;

namespace Zenvitor.Media.Editing
{
    /*
     * PS: Use lazy to keep instance available.
     * PPS:Should pay attention to where to put start and end to operate.
     */
    public class EditeOperate
    {
        /// <summary>
        /// ExecutionAndPublication makes the constructor run once even when several threads touch
        /// Instance at the same time; the constructor is still public, so other instances can be
        /// created.
        /// </summary>
        static readonly Lazy<EditeOperate> LazyInstance = new Lazy<EditeOperate>(() => new EditeOperate(), LazyThreadSafetyMode.ExecutionAndPublication);
        public static EditeOperate Instance => LazyInstance.Value;

        /// <summary>
        /// Gets percentages from the native progress callback during an export, then 100 when the
        /// export body ends, whether it worked or not.
        /// </summary>
        public Action<int> ExportProgressChanged { get; set; }

        [MarshalAs(UnmanagedType.FunctionPtr)]
        private static CSCallback progressCallback;

        public OperateProgress FileProgress = new OperateProgress();

        public string H264Profile = "high";
        public bool UseBigAudioSize { get; set; } = false;
        /// <summary>
        /// Upper bound for preview frame sizes, applied through ShrinkToFit; export paths do not
        /// apply it.
        /// </summary>
        public Size RenderingSize { get; set; } = new Size(1920, 1080);
        public double FrameRate { get; set; } = 20;

        public Size AudioSize
        {
            get
            {
                // Returns 640x360 whatever UseBigAudioSize holds.
                if (!this.UseBigAudioSize)
                    return new Size(640, 360);
                else
                    return new Size(640, 360);
            }
        }

        public string TempDir { get; set; } = null;
        /// <summary>
        /// Filled in the constructor with one entry for each loaded XML profile.
        /// </summary>
        public List<OutputFormatInfo> FormatInfos;
        public Rectangle WaterRect { get; set; }
        public string WarterImagPath { get; set; } = "";
        public ImageSource AudioSource { get; set; } = null;

        public EditeOperate()
        {
            // Reads XmlProfiles.Instance on construction, so the profiles must be loadable before
            // Instance is first used.
            this.FormatInfos = XmlProfiles.Instance.Profiles.Select(o => new OutputFormatInfo(o)).ToList();
        }

        #region Preview
        public void Preview(List<VideoItem> videoItems, Size size, bool play = false, double initSecond = 0)
        {
            size = CommonExt.ShrinkToFit(size, this.RenderingSize);

            var track = new VideoTrack() { Items = videoItems.Cast<VideoTrackBaseItem>().ToList() };

            var outputMedia = new OutputMedia()
            {
                FrameSize = new Size() { Width = size.Width, Height = size.Height },
                VideoTrack = track
            };

            Preview(outputMedia, play, initSecond);
        }

        public void Preview(List<VideoTrackBaseItem> videoItems, List<AudioItem> audioItems, Size size, bool play = false, double initSecond = 0)
        {
            size = CommonExt.ShrinkToFit(size, this.RenderingSize);

            var track = new VideoTrack { Items = videoItems };
            var trackAudio = new Model.AudioTrack { Items = audioItems };

            // With no video items, the video track takes its length from the audio, so an
            // audio-only preview still has a duration.
            if (videoItems == null)
            {
                track.TotalTime = trackAudio.GetTotalTime();
            }

            var outputMedia = new OutputMedia
            {
                FrameSize = new System.Windows.Size { Width = size.Width, Height = size.Height },
                VideoTrack = track,
                AudioTrack = trackAudio,
            };

            Preview(outputMedia, play, initSecond);
        }

        public void Preview(List<AudioItem> audioItems, bool play = false, double initSecond = 0)
        {
            // Audio-only previews use the fixed AudioSize frame and are not fitted to
            // RenderingSize.
            var size = this.AudioSize;

            var trackAudio = new Zenvitor.Media.Editing.Model.AudioTrack { Items = audioItems };
            var track = new VideoTrack();
            track.TotalTime = trackAudio.GetTotalTime();

            var outputMedia = new OutputMedia
            {
                FrameSize = new System.Windows.Size { Width = size.Width, Height = size.Height },
                VideoTrack = track,
                AudioTrack = trackAudio
            };
            // Set after construction because the media type is stored on the inner MediaEditor.
            outputMedia.MediaEditor.Out_Media_type = MediaType.Audio;

            Preview(outputMedia, play, initSecond);
        }

        public void PreviewEmpty()
        {
            // Clears subtitle state and the timeline, then resets player slot 1 and clears its
            // image.
            OutputMedia outputMedia = new OutputMedia();
            Zenvitor.Media.Editing.SubtitleEdit.AssCommon.SetEmptyAss();
            outputMedia.MakeTimeLineEmpty();
            PlayerService.Reset(1);
            PlayerService.SetImage(1, null);
        }

        #endregion

        #region Export
        public async Task<bool> Export(VideoItem videoItem, string outFilePath)
        {
            // The output size is the source's own width and height, and no subtitles are added.
            return await this.Export(new List<VideoTrackBaseItem>() { videoItem }, new Size(videoItem.DescriptionBase.Width, videoItem.DescriptionBase.Height), outFilePath, null);
        }

        public async Task<bool> Export(List<VideoTrackBaseItem> videoItems, Size outSize, string outFilePath, List<SubtitleInfo> subtitleInfos = null)
        {
            var track = new VideoTrack { Items = videoItems.Cast<VideoTrackBaseItem>().ToList() };

            // videoItems must contain at least one item, because the first item's description is
            // read directly.
            var desc = videoItems.FirstOrDefault().DescriptionBase;
            long vbitrate = desc.Task.in_vbitrate;
            // Sources with at least 2211840 pixels get quality -1 and smaller ones get 1; e.g.
            // 1920x1080 = 2073600 gives 1.
            int quality = (desc.Width * desc.Height >= 2211840.0) ? -1 : 1;
            var outMedia = new OutputMedia
            {
                FrameSize = new System.Windows.Size { Width = outSize.Width, Height = outSize.Height },
                VideoTrack = track,
                SubtitleInfos = subtitleInfos,
                OutVbitrate = vbitrate,
                Quality = quality
            };

            outMedia.MediaEditor.Out_Convert_task.out_file = outFilePath;

            // A watermark is applied only when a path is set and the rectangle has a positive
            // width and height.
            if (!string.IsNullOrEmpty(WarterImagPath))// 加水印
            {
                if (WaterRect.Width > 0 && WaterRect.Height > 0)
                {
                    outMedia.MediaEditor.Out_Convert_task.warter_img_path = WarterImagPath;
                    outMedia.MediaEditor.Out_Convert_task.Water_rect = this.WaterRect;
                }
            }

            return await this.Export(outMedia);
        }

        public async Task<bool> Export(List<VideoTrackBaseItem> videoItems, List<Model.AudioItem> audioItems, System.Windows.Size outSize, string outFilePath, List<SubtitleInfo> subtitleInfos = null, CancellationToken cancellationToken = default)
        {
            // Either list may be null; an empty audio track is still attached.
            var trackAudio = new Zenvitor.Media.Editing.Model.AudioTrack();

            if (audioItems != null)
            {
                trackAudio.Items = audioItems;
            }

            VideoTrack track = new VideoTrack();

            if (videoItems != null)
            {
                track.Items = videoItems.Cast<VideoTrackBaseItem>().ToList();
            }
            else
            {
                track.TotalTime = trackAudio.GetTotalTime();
            }

            // These defaults apply when there is no video description, as in an audio-only export.
            long vbitrate = 128000;
            int quality = 1;
            var desc = videoItems?.FirstOrDefault()?.DescriptionBase;

            if (desc != null)
            {
                vbitrate = desc.Task.in_vbitrate;
                quality = (desc.Width * desc.Height >= 2211840.0) ? -1 : 1;
            }

            var outMedia = new OutputMedia
            {
                FrameSize = new System.Windows.Size { Width = outSize.Width, Height = outSize.Height },
                VideoTrack = track,
                AudioTrack = trackAudio,
                SubtitleInfos = subtitleInfos,
                OutVbitrate = vbitrate,
                Quality = quality
            };

            outMedia.MediaEditor.Out_Convert_task.out_file = outFilePath;

            if (!string.IsNullOrEmpty(WarterImagPath))// 加水印
            {
                if (WaterRect.Width > 0 && WaterRect.Height > 0)
                {
                    outMedia.MediaEditor.Out_Convert_task.warter_img_path = WarterImagPath;
                    outMedia.MediaEditor.Out_Convert_task.Water_rect = this.WaterRect;
                }
            }

            return await this.Export(outMedia, cancellationToken);
        }

        /// <summary>
        /// audioBitrate (Kbps) replaces the format's when above 0.
        /// </summary>
        public async Task<bool> ExportAudio(List<AudioItem> audioItems, string outFilePath, int audioBitrate = 0)
        {
            // The video track is empty and the frame is the fixed AudioSize; audioBitrate is
            // passed through as OutAbitrate.
            VideoTrack track = new VideoTrack();
            var trackAudio = new Zenvitor.Media.Editing.Model.AudioTrack { Items = audioItems };
            var size = this.AudioSize;

            var outMedia = new OutputMedia
            {
                FrameSize = new System.Windows.Size { Width = size.Width, Height = size.Height },
                VideoTrack = track,
                AudioTrack = trackAudio,
                SubtitleInfos = null,
                OutAbitrate = audioBitrate
            };

            outMedia.MediaEditor.Out_Convert_task.out_file = outFilePath;

            // No watermark or cancellation token is used on this path.
            return await this.Export(outMedia);
        }
        #endregion

        public void Preview(OutputMedia outputMedia, bool play = false, double initSecond = 0)
        {
            // Preview may return null, and then the player is left as it was.
            var task = outputMedia.Preview();

            if (task != null)
            {
                // Every preview goes to player slot 1, so a new preview replaces the current one.
                PlayerService.SetTask(1, task, play, useOutSizeAndParams: true, initPos: initSecond);
            }
        }

        public async Task<bool> Export(OutputMedia outputMedia, CancellationToken cancellationToken = default)
        {
            // Cancelling tells the native library to stop the conversion instead of aborting the
            // worker thread.
            try
            {
                //外界取消
                cancellationToken.Register(() => MediaLib.SetConvertState((int)BaseEditor.convert_pause_state.PAUSE_STATE_STOP));

                // When the token is already cancelled before the work starts, the body never runs
                // and the continuation returns false.
                return await Task.Run(() =>
                {
                    // The timeline must be loaded before the source is initialised, because
                    // initialisation and the command work on what was loaded.
                    var timeline = outputMedia.ToExportTimeLine();
                    TimelineBuilder.LoadTimeLine(timeline);

                    Log.Info($"Export LoadTimeLine.");

                    progressCallback = new CSCallback(ProgressCallback);
                    MediaLib.SetProgressCallback(progressCallback);

                    outputMedia.SetTaskPara(FormatType.Video);
                    // Stays -1 when initialisation fails or the timeline is empty, so the export
                    // reports false.
                    int result = -1;
                    var convert_task = outputMedia.MediaEditor.Out_Convert_task;

                    if ((outputMedia.MediaEditor.Init_Source(false) == 0) &&
                    TimelineBuilder.IfNotEmpty(timeline))
                    {
                        var cmdargv = convert_task.GetCmdargv();
                        Log.Info("Do FFMpegCommand begin...");
                        // The arguments are joined with '|' and passed as UTF-8 bytes; a return
                        // value of 0 means success.
                        result = MediaLib.FFMpegCommand(Encoding.UTF8.GetBytes(string.Join("|", cmdargv)));
                        Log.Info("Do FFMpegCommand end...");
                    }

                    ExportProgressChanged?.Invoke(100);
                    return result == 0;
                }, cancellationToken).ContinueWith(task =>
                {
                    // A cancelled task or a cancelled token gives false even if the command
                    // returned 0; when the work throws, reading task.Result throws too, and the
                    // catch turns that into false.
                    return (task.IsCanceled || cancellationToken.IsCancellationRequested) ? false : task.Result;
                });
            }
            catch (Exception ex)
            {
                // Every exception ends in false and none is rethrown to the caller.
                return false;
            }
        }

        public void Cancel()
        {
            // Sets the same stop state that token cancellation sets, for whatever conversion the
            // native library is running.
            MediaLib.SetConvertState((int)BaseEditor.convert_pause_state.PAUSE_STATE_STOP);
        }

        int ProgressCallback(IntPtr progressPtr)
        {
            // Copies the native ProgressInfo struct into managed memory, then returns 0 to the
            // native caller.
            ProgressInfo info = (ProgressInfo)Marshal.PtrToStructure(progressPtr, typeof(ProgressInfo));
            this.ExportProgressChanged?.Invoke(info.Progress);
            return 0;
        }
    }
}
