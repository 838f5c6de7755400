/*
 * Sends the surface to the email share path, first swapping in a watermarked copy when asked.
 */
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight
{
    class EmailDestionation : IDestionation
    {
        #region IDestionation 成员

        public bool Export(ISurface surface, bool addWaterMark)
        {
            ISurface finalSurface = null;
            if (addWaterMark)
            {
                finalSurface = WaterMarkHelper.CreateSurfaceWithWaterMark(surface);
            }

            ShareImage.ToEmail(finalSurface ?? surface);

            // Only a separately created watermarked copy is disposed; the caller's surface stays
            // owned by the caller.
            if (finalSurface != null && finalSurface != surface)
            {
                finalSurface.Dispose();
            }
            return true;
        }

        public void Dispose()
        {
        }

        #endregion
    }
}
