namespace Zenvitor.Utils.VideoGrabber.Infrastructure.Hooker
{
    /// <summary>
    /// Switch of the Winsock connect() hook that sends the browser's RTMP connections through the
    /// rtmpsrv.exe sniffer. The hook itself is native code that is not in this checkout; what is
    /// left is the flag that DetectedRtmpService turns off while a stream is fetched directly.
    /// </summary>
    public static class Connect
    {
        public static bool Enabled { get; set; } = true;
    }
}
