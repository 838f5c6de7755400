using System.Drawing;

namespace Zenvitor.ScreenRecorderPro3.Drawing
{
    /// <summary>The text alignments the overlays draw with.</summary>
    static class StrFormat
    {
        public static readonly StringFormat BothCentered = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center };
        public static readonly StringFormat HCentered = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Near };
        public static readonly StringFormat VCenteredHNear = new StringFormat { Alignment = StringAlignment.Near, LineAlignment = StringAlignment.Center };
    }

    /// <summary>The cursor of the on-screen drawing board.</summary>
    static class CustomCursors2
    {
        public static readonly System.Windows.Input.Cursor RecEditCross = System.Windows.Input.Cursors.Cross;
    }
}
