namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>The kind of a message dialog: its icon and buttons.</summary>
    public enum DialogType
    {
        None,
        Info,
        Success,
        Fail,
        Cancel,
        Progress
    }
}
