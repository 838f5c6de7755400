using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using FFMpegCore;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.Record;

namespace Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG
{
    // Stand-in for the program's native media engine (WXMedia.dll, with libffmpeg.dll), which is
    // not in the checkout: a renderer and device layer. Media information, pictures and ffmpeg
    // command lines go to the ffmpeg and ffprobe programs through Zenvitor.Media.FFMpeg
    // (FFMpegCore); the player keeps the clock of the file it opened and draws nothing; audio
    // devices, the audio test and player and the sound levels find no device; the capture
    // watermark is handed to 006's engine; global values are kept.

    /// <summary>A decoded frame (BGRA) of the player.</summary>
    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    public delegate void VideoDataCallbck(IntPtr ptrbuf, int width, int height);

    /// <summary>A player event (start, stop, end, error) with its id and message.</summary>
    [UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet = CharSet.Unicode)]
    public delegate void WXFfmpegOnEvent(IntPtr ptrCtx, string wszID, uint iEvent, string wszMsg);

    /// <summary>The state of an export, compression or merge.</summary>
    public enum ConvertState
    {
        None,
        Coverting,
        Completed,
        Errored,
    }

    /// <summary>The playback speeds the player offers.</summary>
    public enum AVSpeed
    {
        LittleSlow,
        Normal,
        LittleQuick,
        Speed,
        FasterSpeed,
        Fast,
    }

    /// <summary>
    /// The engine's handles: an IntPtr standing for a managed object until it is destroyed.
    /// </summary>
    static class WXHandle
    {
        public static IntPtr Create(object target)
        {
            return GCHandle.ToIntPtr(GCHandle.Alloc(target));
        }

        public static T Get<T>(IntPtr handle) where T : class
        {
            return handle == IntPtr.Zero ? null : GCHandle.FromIntPtr(handle).Target as T;
        }

        public static void Destroy(IntPtr handle)
        {
            if (handle != IntPtr.Zero) GCHandle.FromIntPtr(handle).Free();
        }

        /// <summary>Saves a picture as JPEG (a .jpg or .jpeg name) or PNG; 0 when saved.</summary>
        public static int Save(Bitmap picture, string filePath)
        {
            if (picture == null) return -1;
            using (picture)
            {
                var ext = Path.GetExtension(filePath).ToLower();
                picture.Save(filePath, ext == ".jpg" || ext == ".jpeg" ? ImageFormat.Jpeg : ImageFormat.Png);
            }
            return 0;
        }
    }

    public static class WXPlayLib
    {
        /// <summary>
        /// An opened file: its length and the clock of the play position, in ms.
        /// </summary>
        private class Player
        {
            public ConvertTask Media;
            public long Total;
            public int Speed = 100;
            public int Volume = 100;
            private int state;
            private long position;
            private DateTime started;

            /// <summary>0 stopped, 2 playing, 3 paused, 4 played to the end.</summary>
            public int State
            {
                get { return state == 2 && Time >= Total ? 4 : state; }
            }

            /// <summary>Runs while playing, at Speed percent.</summary>
            public long Time
            {
                get { return state != 2 ? position : Math.Min(Total, position + (long)((DateTime.Now - started).TotalMilliseconds * Speed / 100)); }
                set { position = Math.Max(0, Math.Min(value, Total)); started = DateTime.Now; }
            }

            /// <summary>Enters a state at the position reached.</summary>
            public void Go(int newState)
            {
                Time = Time;
                state = newState;
            }
        }

        /// <summary>
        /// Opens a file at speed percent and seek ms; zero when it is not readable media.
        /// </summary>
        public static IntPtr WXFfplayCreate(string type, string filePath, int speed, long seek)
        {
            var media = CommonClass.Analyse(filePath);
            if (media == null) return IntPtr.Zero;
            var player = new Player { Media = media, Total = media.duration / 1000, Speed = speed > 0 ? speed : 100 };
            player.Time = seek;
            return WXHandle.Create(player);
        }

        public static void WXFfplayDestroy(IntPtr ptr)
        {
            WXHandle.Destroy(ptr);
        }

        public static bool WXFfplayStart(IntPtr ptr)
        {
            var player = WXHandle.Get<Player>(ptr);
            player?.Go(2);
            return player != null;
        }

        public static void WXFfplayStop(IntPtr ptr)
        {
            var player = WXHandle.Get<Player>(ptr);
            if (player == null) return;
            player.Go(0);
            player.Time = 0;
        }

        public static void WXFfplayPause(IntPtr ptr)
        {
            var player = WXHandle.Get<Player>(ptr);
            if (player != null && (player.State == 2 || player.State == 4)) player.Go(3);
        }

        public static void WXFfplayResume(IntPtr ptr)
        {
            var player = WXHandle.Get<Player>(ptr);
            if (player != null && player.State == 3) player.Go(2);
        }

        public static void WXFfplaySeek(IntPtr ptr, long pts)
        {
            var player = WXHandle.Get<Player>(ptr);
            if (player != null) player.Time = pts;
        }

        public static void WXFfplaySpeed(IntPtr ptr, int speed)
        {
            var player = WXHandle.Get<Player>(ptr);
            if (player == null || speed <= 0) return;
            player.Time = player.Time;
            player.Speed = speed;
        }

        public static void WXFfplaySetVolume(IntPtr ptr, int volume)
        {
            var player = WXHandle.Get<Player>(ptr);
            if (player != null) player.Volume = volume;
        }

        /// <summary>
        /// 0 stopped (also with no player: the file list's double-click starts a player in this
        /// state), 2 playing, 3 paused, 4 ended.
        /// </summary>
        public static int WXFfplayGetState(IntPtr ptr)
        {
            return WXHandle.Get<Player>(ptr)?.State ?? 0;
        }

        public static long WXFfplayGetTotalTime(IntPtr ptr)
        {
            return WXHandle.Get<Player>(ptr)?.Total ?? 0;
        }

        public static long WXFfplayGetCurrTime(IntPtr ptr)
        {
            return WXHandle.Get<Player>(ptr)?.Time ?? 0;
        }

        /// <summary>Saves the frame at the play position; 0 when saved.</summary>
        public static int WXFfplayShotPicture(IntPtr ptr, string filePath, int quality)
        {
            var player = WXHandle.Get<Player>(ptr);
            return player == null ? -1 : WXHandle.Save(CommonClass.GetFrame(player.Media, TimeSpan.FromMilliseconds(player.Time), Size.Empty), filePath);
        }

        /// <summary>The player draws nothing, so no frame is passed on.</summary>
        public static void WXFfplaySetVideoCB(IntPtr ptr, VideoDataCallbck cb)
        {
        }

        /// <summary>No player event is raised.</summary>
        public static void WXFfplaySetEventCb(IntPtr ptr, WXFfmpegOnEvent cb)
        {
        }
    }

    public static class WXMediaInfoLib
    {
        /// <summary>Reads a media file; error is 0 and the handle non-zero when it is readable.</summary>
        public static IntPtr WXMediaInfoCreateFast(string filePath, ref int error)
        {
            var media = CommonClass.Analyse(filePath);
            error = media == null ? -1 : 0;
            return media == null ? IntPtr.Zero : WXHandle.Create(media);
        }

        public static void WXMediaInfoDestroy(IntPtr info)
        {
            WXHandle.Destroy(info);
        }

        public static long WXMediaInfoGetFileSize(IntPtr info)
        {
            return new FileInfo(WXHandle.Get<ConvertTask>(info).in_file).Length;
        }

        /// <summary>In ms.</summary>
        public static long WXMediaInfoGetFileDuration(IntPtr info)
        {
            return WXHandle.Get<ConvertTask>(info).duration / 1000;
        }

        /// <summary>In kilobits per second, as a list entry's bitrate (a recording's VideoBitrate).</summary>
        public static long WXMediaInfoGetVideoBitrate(IntPtr info)
        {
            return WXHandle.Get<ConvertTask>(info).in_bitrate / 1000;
        }

        public static double WXMediaInfoGetVideoAvgFps(IntPtr info)
        {
            return WXHandle.Get<ConvertTask>(info).in_framerate;
        }

        /// <summary>Saves the file's first picture; 0 when saved.</summary>
        public static int WXMediaInfoGetCusPicture(IntPtr info, string picPath, int quality)
        {
            return WXHandle.Save(CommonClass.GetFrame(WXHandle.Get<ConvertTask>(info), TimeSpan.Zero, Size.Empty), picPath);
        }

        /// <summary>
        /// Runs an ffmpeg command line ("ffmpeg -i ..."); returns ffmpeg's exit code, -1 when it
        /// cannot run.
        /// </summary>
        public static int FfmpegExeProcess2Wrap(string cmd)
        {
            var args = cmd.Trim();
            var space = args.IndexOf(' ');
            try
            {
                using (var process = Process.Start(new ProcessStartInfo(GlobalFFOptions.GetFFMpegBinaryPath(), space < 0 ? "" : args.Substring(space + 1)) { UseShellExecute = false, CreateNoWindow = true }))
                {
                    process.WaitForExit();
                    return process.ExitCode;
                }
            }
            catch (Exception)
            {
                return -1;
            }
        }

        /// <summary>The default device's name (0 microphone, 1 system sound): there is none.</summary>
        public static string WXWasapiGetDefaultName(int type)
        {
            return "";
        }

        /// <summary>No output device plays the file: no player.</summary>
        public static IntPtr WXAudioFilePlayerStart(string filePath)
        {
            return IntPtr.Zero;
        }

        public static void WXAudioFilePlayerStop(IntPtr player)
        {
        }

        /// <summary>No microphone to test: no test.</summary>
        public static IntPtr WXAudioTestStart(string device, int type)
        {
            return IntPtr.Zero;
        }

        public static void WXAudioTestStop(IntPtr test)
        {
        }
    }

    public static class WXConvertLib
    {
        private static int listenWaveLength;

        /// <summary>
        /// The image drawn over the recording at x,y ("" for none), handed to 006's engine.
        /// </summary>
        public static void WXCaptureSetWM(string imagePath, int x, int y)
        {
            Rec.SetCaptureWatermark(imagePath, x, y);
        }

        /// <summary>The number of level values WXGetSystemData and WXGetMicData write.</summary>
        public static void WXSetListenWaveLength(int length)
        {
            listenWaveLength = length;
        }

        /// <summary>No device is heard: the levels are silence.</summary>
        public static void WXGetSystemData(IntPtr data)
        {
            Marshal.Copy(new int[listenWaveLength], 0, data, listenWaveLength);
        }

        public static void WXGetMicData(IntPtr data)
        {
            Marshal.Copy(new int[listenWaveLength], 0, data, listenWaveLength);
        }
    }

    public static class WXCaptureLibEx
    {
        private static readonly Dictionary<string, int> values = new Dictionary<string, int>();

        public static void WXSetGlobalValue(string name, int value)
        {
            lock (values) values[name] = value;
        }
    }
}
