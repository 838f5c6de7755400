namespace Zenvitor.ScreenRecorderPro3.Globals
{
    /// <summary>The window the light editor was opened from, shown again when it closes.</summary>
    public enum FromWin
    {
        Main,
        Editor,
    }
}
