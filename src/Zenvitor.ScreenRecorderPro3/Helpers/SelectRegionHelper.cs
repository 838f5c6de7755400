/*
 * Lets registered observers hide themselves while the user drags out a screen region, then shows
 * them again. Observers added with AttachObserver get HideSelfOnSselectRegion before
 * Screenshot.SelectRegion runs and ShowSelfOnSselectRegion after it returns. Because failures are
 * caught, the show step always follows the hide step.
 */
using System.Drawing;
using System.Collections.Generic;

using Zenvitor.Utils.ScreenshotLight;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class SelectRegionHelper
    {
        #region member
        /// <summary>
        /// Duplicates are allowed: an observer attached twice is hidden and shown twice, and each
        /// UnattachObserver call removes one occurrence.
        /// </summary>
        private static List<IHideSelfOnSselectRegion> observers = new List<IHideSelfOnSselectRegion>();
        #endregion

        #region public methods
        public static void AttachObserver(IHideSelfOnSselectRegion observer)
        {
            if (observer != null)
            {
                observers.Add(observer);
            }
        }

        public static void UnattachObserver(IHideSelfOnSselectRegion observer)
        {
            if (observer != null)
            {
                observers.Remove(observer);
            }
        }

        public static Rectangle SelectRegion()
        {
            observers.ForEach(observer =>
            {
                observer.HideSelfOnSselectRegion();
            });
            Rectangle region;
            try
            {
                region = Screenshot.SelectRegion(true, true, AppSettings.RecHideUI ? 10 : 0, 100);
            }
            catch
            {
                // Any failure becomes Rectangle.Empty, so callers check for an empty region and
                // the observers below still reappear.
                region = Rectangle.Empty;
            }
            observers.ForEach(observer =>
            {
                observer.ShowSelfOnSselectRegion();
            });
            return region;
        }
        #endregion
    }
}
