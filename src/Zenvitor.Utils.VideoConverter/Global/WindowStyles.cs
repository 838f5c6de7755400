namespace Zenvitor.Utils.VideoConverter.Global
{
    using System;

    /// <summary>
    /// Window style bits the controls add in CreateParams.
    /// </summary>
    [Flags]
    public enum CreateParamStyle
    {
        ClipChildren = 0x02000000,
        ClipSiblings = 0x04000000
    }

    [Flags]
    public enum CreateParamExStyle
    {
        Transparent = 0x00000020
    }

    public enum WindowsMessages
    {
        NCHITTEST = 0x0084
    }

    public enum WindowMessage
    {
        WM_NCHITTEST = 0x0084,
        WM_SYSCOMMAND = 0x0112
    }
}
