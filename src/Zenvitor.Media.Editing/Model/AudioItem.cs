/*
 * Turns an analyzed media description into an audio clip on the editing track and translates it
 * into render-engine contexts. The constructor copies the task, clip range and duration from a
 * DescriptionVideo and sizes the track width from the frame rate. Both preview paths go through
 * GenerateTimeLine, which rebuilds AudioContext on every call. Only the single-item preview writes
 * tracks into the TimeLine; the full path leaves AudioContext for AudioTrack.ToTimeLine to read
 * afterwards.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Xml.Schema;
using Newtonsoft.Json;

namespace Zenvitor.Media.Editing.Model
{
    public class AudioItem : TrackItem
    {
        /// <summary>
        /// Rebuilt on every GenerateTimeLine call and read by AudioTrack.ToTimeLine right after
        /// calling ToTimeLine; excluded from JSON.
        /// </summary>
        [JsonIgnore] public AudioContext AudioContext;

        public AudioItem()
        {
        }

        public AudioItem(DescriptionVideo descriptionFile) : this()
        {
            InnerClipTime = new ClipTime();
            DescriptionBase = descriptionFile;
            Task = descriptionFile.Task;
            SetClipTime(0, descriptionFile.DurationValue.TotalMilliseconds);
            Duration = descriptionFile.DurationValue.TotalSeconds;
            // Width in frames: a 10-second file at a frame rate of 25 gives 250, which also
            // becomes the maximum width.
            TrackWidth = Duration * EditeOperate.Instance.FrameRate;
            MaxTrackWidth = TrackWidth;
        }

        protected override MediaType InitSourcePreviewTask(ref ConvertTask task)
        {
            return MediaType.Audio;
        }

        public override TimeLine SetPreview()
        {
            var timeLine = new TimeLine();
            var size = EditeOperate.Instance.AudioSize;
            // Single mode makes the returned timeline hold only this clip.
            return GenerateTimeLine(PreviewType.Single, size, timeLine);
        }

        public override TimeLine ToTimeLine(Size size, TimeLine timeLine, bool isTrackMuted = false,
            bool isOutput = false)
        {
            // Full mode only refreshes AudioContext; the timeline passed in comes back without
            // this clip's tracks, which the owning track adds itself.
            return GenerateTimeLine(PreviewType.Full, size, timeLine, isTrackMuted);
        }

        /// <summary>
        /// Clip times are divided by 1,000,000 to get float seconds, so Start_time 2,000,000 and
        /// Clip_duration 3,000,000 give start 2 and end 5.
        /// </summary>
        protected virtual TimeLine GenerateTimeLine(PreviewType previewType, Size size, TimeLine timeLine,
            bool isTrackMuted = false)
        {
            //音频流
            AudioContext = new AudioContext
            {
                header = new MediaHeader
                {
                    path = FileName,
                    volume = Volume,
                    fadein = 0,
                    fadeout = 0,
                    start = InnerClipTime.Start_time / 1000000f,
                    end = (InnerClipTime.Clip_duration + InnerClipTime.Start_time) / 1000000f,
                    speed = Convert.ToSingle(Speed),
                    audioenhance = false,
                    audioEffect = AudioEffectType.AE_None
                }
            };
            AudioContext.offset = 0;
            // Single preview replaces both track arrays, pairing the audio with a video context
            // over the same start and end.
            if (previewType == PreviewType.Single)
            {
                //视频流
                var videos = new VideoContext(true)
                {
                    header = new MediaHeader(true)
                    {
                        path = "|000000",
                        start = InnerClipTime.Start_time / 1000000f,
                        end = (InnerClipTime.Start_time + InnerClipTime.Clip_duration) / 1000000f,
                        volume = Volume
                    }
                };
                AudioContext.offset = 0;
                AudioContext.header.volume = Volume;
                timeLine.VideoTrack = new[] {videos};
                var audios = new[] {AudioContext};
                timeLine.AudioTrack = audios;
            }
            return timeLine;
        }
    }
}
