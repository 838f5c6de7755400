namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>The part of the webcam preview the mouse drags: an edge or corner resizes, the center moves.</summary>
    public enum MouseMoveType
    {
        None,
        Center,
        TopLeft,
        TopRight,
        BottomLeft,
        BottomRight,
        TopHorizental,
        BottomHorizental,
        LeftVertical,
        RightVertical,
    }
}
