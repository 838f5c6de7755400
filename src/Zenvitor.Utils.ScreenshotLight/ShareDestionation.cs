/*
 * Sends a surface to one share target picked by ShareDst, optionally through a watermarked copy
 * that is disposed afterwards. The result only says whether ShareDst named a known target. Any
 * outcome of the ShareImage call itself is not reflected. CallerForm is passed on only for the
 * cloud target.
 */
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.ScreenshotLight.Drawing;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenshotLight
{
    class ShareDestionation : IDestionation
    {
        /// <summary>
        /// None is the zero value and the default chosen by the parameterless constructor; it
        /// matches no case below, so Export returns false.
        /// </summary>
        public enum ShareDest
        {
            None = 0,
            Cloud,
            Facebook,
            Twitter,
            GooglePlus,
            Pinterest,
            Email
        }

        public ShareDest ShareDst { get; set; }
        /// <summary>
        /// Only read by the Cloud case; other targets ignore it.
        /// </summary>
        public Form CallerForm { get; set; }

        public ShareDestionation()
        {
            ShareDst = ShareDest.None;
        }

        public ShareDestionation(ShareDest dst)
        {
            ShareDst = dst;
        }

        #region IDestionation 成员

        public bool Export(Imaging.ISurface surface, bool addWaterMark)
        {
            ISurface finalSurface = null;
            if (addWaterMark)
            {
                finalSurface = WaterMarkHelper.CreateSurfaceWithWaterMark(surface);
            }

            // Starts true and becomes false only in the default branch, for None or any value
            // outside the listed members.
            bool r = true;
            ISurface exportingSurface = finalSurface != null ? finalSurface : surface;
            switch (ShareDst)
            {
                case ShareDest.Cloud:
                    ShareImage.ToCloud(exportingSurface, CallerForm);
                    break;
                case ShareDest.Facebook:
                    ShareImage.ToFacebook(exportingSurface);
                    break;
                case ShareDest.Twitter:
                    ShareImage.ToTwitter(exportingSurface);
                    break;
                case ShareDest.GooglePlus:
                    ShareImage.ToGooglePlus(exportingSurface);
                    break;
                case ShareDest.Pinterest:
                    ShareImage.ToPinterest(exportingSurface);
                    break;
                case ShareDest.Email:
                    ShareImage.ToEmail(exportingSurface);
                    break;
                default:
                    r = false;
                    break;
            }

            // The copy is made before the switch even when ShareDst is None, so this disposal also
            // covers the case where nothing was shared.
            if (finalSurface != null && finalSurface != surface)
            {
                finalSurface.Dispose();
            }
            return r;
        }

        public void Dispose()
        {
        }
        #endregion
    }
}
