namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// The recording mode of the main panel; the values are AppSettings.RecordingType's (0 screen,
    /// 1 audio, 2 camera, 3 game).
    /// </summary>
    public enum RecordType
    {
        Vedio = 0,
        Audio = 1,
        Camera = 2,
        Game = 3,
        Video = Vedio,
        Screen = Vedio,
    }

    /// <summary>What started a recording: the user, a scheduled task or a followed program.</summary>
    public enum RecordCreateType
    {
        Unknown,
        Video,
        Audio,
        Camera,
        Task,
        Follow,
    }
}
