namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>The kind of a listed file; the file list filters on its integer value (0 all).</summary>
    public enum MaterialType
    {
        None,
        Video,
        Audio,
        Picture,
    }

    /// <summary>The list a file belongs to; every recording is stored as AVFiles, which the list's checks also name RecFiles, RealTimeFiles and ScreenCaptureFiles.</summary>
    public enum enumFilePropertity
    {
        AVFiles,
        ScreenShotFiles,
        RecFiles = AVFiles,
        RealTimeFiles = AVFiles,
        ScreenCaptureFiles = AVFiles,
    }

    public enum SortByEnum
    {
        SortByDate,
    }

    public enum SortOrDescByEnum
    {
        SortOrdeerByAsc,
        SortOrdeerByDesc,
    }

    /// <summary>The webcam overlay's corner; the order is the camera settings list's.</summary>
    public enum CameraPostion
    {
        Center,
        BottomRight,
        TopRight,
        LeftBottom,
        LeftTop,
    }

    /// <summary>The game recording's frame rate: fixed (0) or variable (1), AppSettings.RecGameFramerateMode.</summary>
    static class RecFramerateMode
    {
        public const int Fixed = 0;
        public const int Variable = 1;
    }
}
