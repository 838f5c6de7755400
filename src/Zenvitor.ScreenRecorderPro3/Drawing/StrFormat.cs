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

    /// <summary>
    /// The sizing gripper's cursors: the system's sizing cursors (no images of their own ship) and
    /// the screenshot editor's move cursor.
    /// </summary>
    static class CustomCursors
    {
        public static System.Windows.Forms.Cursor SizeNWSE => System.Windows.Forms.Cursors.SizeNWSE;
        public static System.Windows.Forms.Cursor SizeNESW => System.Windows.Forms.Cursors.SizeNESW;
        public static System.Windows.Forms.Cursor SizeNS => System.Windows.Forms.Cursors.SizeNS;
        public static System.Windows.Forms.Cursor SizeWE => System.Windows.Forms.Cursors.SizeWE;
        public static System.Windows.Forms.Cursor SizeAll => Zenvitor.Utils.ScreenshotLight.Drawing.CustomCursors.SizeAll;
    }

    /// <summary>The cursor of the on-screen drawing board.</summary>
    static class WpfCustomCursors
    {
        public static readonly System.Windows.Input.Cursor RecEditCross = System.Windows.Input.Cursors.Cross;
    }
}
