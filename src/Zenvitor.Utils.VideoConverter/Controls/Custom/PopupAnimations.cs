using System;

namespace Zenvitor.Utils.VideoConverter.Controls.Custom
{
    /// <summary>
    /// Popup show/hide animations. The low 20 bits are AnimateWindow flags; Roll (AnimateWindow's
    /// default) and SystemDefault lie above them.
    /// </summary>
    [Flags]
    public enum PopupAnimations : uint
    {
        None = 0,
        LeftToRight = 0x00001,
        RightToLeft = 0x00002,
        TopToBottom = 0x00004,
        BottomToTop = 0x00008,
        Center = 0x00010,
        Slide = 0x40000,
        Blend = 0x80000,
        Roll = 0x100000,
        SystemDefault = 0x200000
    }
}
