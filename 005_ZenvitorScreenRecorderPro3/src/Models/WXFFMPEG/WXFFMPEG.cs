using System;
using System.Runtime.InteropServices;

namespace Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG
{
    // The program's native media engine (WXMedia.dll, with libffmpeg.dll): playback, media
    // information, audio levels and test sound, the recording watermark and global values. A
    // renderer and device layer: its declarations are the program's calls, kept as written.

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

    public static class WXPlayLib
    {
        private const string Dll = "WXMedia.dll";

        [DllImport(Dll, CharSet = CharSet.Unicode)]
        public static extern IntPtr WXFfplayCreate(string type, string filePath, int speed, long seek);
        [DllImport(Dll)]
        public static extern void WXFfplayDestroy(IntPtr ptr);
        [DllImport(Dll)]
        public static extern bool WXFfplayStart(IntPtr ptr);
        [DllImport(Dll)]
        public static extern void WXFfplayStop(IntPtr ptr);
        [DllImport(Dll)]
        public static extern void WXFfplayPause(IntPtr ptr);
        [DllImport(Dll)]
        public static extern void WXFfplayResume(IntPtr ptr);
        [DllImport(Dll)]
        public static extern void WXFfplaySeek(IntPtr ptr, long pts);
        [DllImport(Dll)]
        public static extern void WXFfplaySpeed(IntPtr ptr, int speed);
        [DllImport(Dll)]
        public static extern void WXFfplaySetVolume(IntPtr ptr, int volume);
        [DllImport(Dll)]
        public static extern int WXFfplayGetState(IntPtr ptr);
        [DllImport(Dll)]
        public static extern long WXFfplayGetTotalTime(IntPtr ptr);
        [DllImport(Dll)]
        public static extern long WXFfplayGetCurrTime(IntPtr ptr);
        [DllImport(Dll, CharSet = CharSet.Unicode)]
        public static extern int WXFfplayShotPicture(IntPtr ptr, string filePath, int quality);
        [DllImport(Dll)]
        public static extern void WXFfplaySetVideoCB(IntPtr ptr, VideoDataCallbck cb);
        [DllImport(Dll)]
        public static extern void WXFfplaySetEventCb(IntPtr ptr, WXFfmpegOnEvent cb);
    }

    public static class WXMediaInfoLib
    {
        private const string Dll = "WXMedia.dll";

        [DllImport(Dll, CharSet = CharSet.Unicode)]
        public static extern IntPtr WXMediaInfoCreateFast(string filePath, ref int error);
        [DllImport(Dll)]
        public static extern void WXMediaInfoDestroy(IntPtr info);
        [DllImport(Dll)]
        public static extern long WXMediaInfoGetFileSize(IntPtr info);
        [DllImport(Dll)]
        public static extern long WXMediaInfoGetFileDuration(IntPtr info);
        [DllImport(Dll)]
        public static extern long WXMediaInfoGetVideoBitrate(IntPtr info);
        [DllImport(Dll)]
        public static extern double WXMediaInfoGetVideoAvgFps(IntPtr info);
        [DllImport(Dll, CharSet = CharSet.Unicode)]
        public static extern int WXMediaInfoGetCusPicture(IntPtr info, string picPath, int quality);
        [DllImport(Dll, CharSet = CharSet.Unicode)]
        public static extern int FfmpegExeProcess2Wrap(string cmd);
        [DllImport(Dll, CharSet = CharSet.Unicode)]
        public static extern string WXWasapiGetDefaultName(int type);
        [DllImport(Dll, CharSet = CharSet.Unicode)]
        public static extern IntPtr WXAudioFilePlayerStart(string filePath);
        [DllImport(Dll)]
        public static extern void WXAudioFilePlayerStop(IntPtr player);
        [DllImport(Dll, CharSet = CharSet.Unicode)]
        public static extern IntPtr WXAudioTestStart(string device, int type);
        [DllImport(Dll)]
        public static extern void WXAudioTestStop(IntPtr test);
    }

    public static class WXConvertLib
    {
        private const string Dll = "WXMedia.dll";

        [DllImport(Dll, CharSet = CharSet.Unicode)]
        public static extern void WXCaptureSetWM(string imagePath, int x, int y);
        [DllImport(Dll)]
        public static extern void WXSetListenWaveLength(int length);
        [DllImport(Dll)]
        public static extern void WXGetSystemData(IntPtr data);
        [DllImport(Dll)]
        public static extern void WXGetMicData(IntPtr data);
    }

    public static class WXCaptureLibEx
    {
        private const string Dll = "WXMedia.dll";

        [DllImport(Dll, CharSet = CharSet.Unicode)]
        public static extern void WXSetGlobalValue(string name, int value);
    }
}
