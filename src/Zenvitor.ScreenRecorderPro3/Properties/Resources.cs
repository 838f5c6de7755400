using System.Drawing;
using System.IO;

namespace Zenvitor.ScreenRecorderPro3.Properties
{
    /// <summary>
    /// The program's images: the trial and brand watermarks, the game overlay logo, the titles
    /// background, the lock-window tip and the form icon, embedded from Properties/Images and Icons.
    /// </summary>
    internal static class Resources
    {
        private static Stream GetStream(string name)
        {
            return typeof(Resources).Assembly.GetManifestResourceStream("Zenvitor.ScreenRecorderPro3.Properties." + name);
        }

        private static Bitmap GetBitmap(string name)
        {
            return new Bitmap(GetStream(name + ".png"));
        }

        internal static Bitmap f7Logo => GetBitmap("f7Logo");
        internal static Bitmap logoPrint => GetBitmap("logoPrint");
        internal static Bitmap ZHlogoPrint => GetBitmap("ZHlogoPrint");
        internal static Bitmap ZHlogoPrintWPS => GetBitmap("ZHlogoPrintWPS");
        internal static Bitmap videoBg => GetBitmap("videoBg");
        internal static Bitmap lockWindowTipBack => GetBitmap("lockWindowTipBack");
        internal static Icon dormemexRecLight => new Icon(GetStream("dormemexRecLight.ico"));
    }
}
