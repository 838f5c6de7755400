using System.Drawing;

namespace Zenvitor.ScreenRecorderPro3.Forms.Resources
{
    /// <summary>The overlay forms' images (ResMgr), embedded from Forms/Resources.</summary>
    internal static class FormResources
    {
        private static Bitmap GetBitmap(string name)
        {
            return new Bitmap(typeof(FormResources).Assembly.GetManifestResourceStream("Zenvitor.ScreenRecorderPro3.Forms.Resources." + name + ".png"));
        }

        internal static Bitmap mouse_middle => GetBitmap("mouse_middle");
        internal static Bitmap mouse_middle_x2 => GetBitmap("mouse_middle_x2");
        internal static Bitmap size_all => GetBitmap("size_all");
    }
}
