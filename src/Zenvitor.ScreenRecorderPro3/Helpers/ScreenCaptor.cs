using System.Drawing;
using Zenvitor.Utils.ScreenshotLight;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    /// <summary>Pictures of the screen, taken by the screenshot library.</summary>
    static class ScreenCaptor
    {
        public static Bitmap CaptureRectangle(Rectangle rect)
        {
            return (Bitmap)Screenshot.CaptureRectangle(rect);
        }

        /// <summary>All screens together.</summary>
        public static Bitmap CaptureAllFullScreen()
        {
            return CaptureRectangle(ScreenHelper.GetAllScreenBounds());
        }
    }
}
