/*
 * Holds one shared set of images for the browser buttons and menu, the window-frame buttons and
 * the convert controls, and chooses between a double-size set (resource names ending in _2x) and a
 * normal-size set. The static constructor runs Refresh once before any member is first read, so
 * the first choice follows DpiEx.Scaled as it stands at that moment. Refresh can be called again
 * later to move every property to whichever set DpiEx.Scaled now selects. Each property has a
 * private setter, so only the refresh methods here write them. Code that kept an image from an
 * earlier Refresh still holds that old reference and must read the property again to get the new
 * set.
 */
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;
using Zenvitor.Utils.VideoGrabber.Resources.VDC;

namespace Zenvitor.Utils.VideoGrabber.Resources.Images
{
    internal static class Images
    {
        /// <summary>
        /// Most buttons come as a group of three images, Normal, Hover and Down. Each refresh
        /// method fills all three from resource names that share a stem and end in the matching
        /// state word.
        /// </summary>
        public static System.Drawing.Image BrowserButtonAddTabNormal { get; private set; }

        public static System.Drawing.Image BrowserButtonAddTabHover { get; private set; }

        public static System.Drawing.Image BrowserButtonAddTabDown { get; private set; }

        /// <summary>
        /// The close-tab images are read from the browser_close resources in both sets.
        /// </summary>
        public static System.Drawing.Image BrowserButtonCloseTabNormal { get; private set; }

        public static System.Drawing.Image BrowserButtonCloseTabHover { get; private set; }

        public static System.Drawing.Image BrowserButtonCloseTabDown { get; private set; }

        /// <summary>
        /// Back and forward are read from the browser_pre and browser_next resources, not from
        /// names with back or forward in them.
        /// </summary>
        public static System.Drawing.Image BrowserButtonGoBackNormal { get; private set; }
        public static System.Drawing.Image BrowserButtonGoBackHover { get; private set; }
        public static System.Drawing.Image BrowserButtonGoBackDown { get; private set; }

        public static System.Drawing.Image BrowserButtonGoForwardNormal { get; private set; }
        public static System.Drawing.Image BrowserButtonGoForwardHover { get; private set; }
        public static System.Drawing.Image BrowserButtonGoForwardDown { get; private set; }

        /// <summary>
        /// Reload is read from browser_refresh, while the Stop group below is read from the
        /// separate stop_refresh resources, so the two buttons never share an image.
        /// </summary>
        public static System.Drawing.Image BrowserButtonReloadNormal { get; private set; }
        public static System.Drawing.Image BrowserButtonReloadHover { get; private set; }
        public static System.Drawing.Image BrowserButtonReloadDown { get; private set; }

        public static System.Drawing.Image BrowserButtonStopNormal { get; private set; }
        public static System.Drawing.Image BrowserButtonStopHover { get; private set; }
        public static System.Drawing.Image BrowserButtonStopDown { get; private set; }

        /// <summary>
        /// The add-to-download group follows the same three-state pattern, read from
        /// add_to_download resources.
        /// </summary>
        public static System.Drawing.Image BrowserButtonAddToDownloadNormal { get; private set; }
        public static System.Drawing.Image BrowserButtonAddToDownloadHover { get; private set; }
        public static System.Drawing.Image BrowserButtonAddToDownloadDown { get; private set; }

        /// <summary>
        /// This is the only property without state variants. Both sets fill it from
        /// browser_website_enter_normal, with _2x added for the large set.
        /// </summary>
        public static System.Drawing.Image BrowserFavicon { get; private set; }

        /// <summary>
        /// Each browser or platform menu entry has Down, Hover and Normal images, declared here in
        /// that order. The iOS group is read from the mac resources in both sets.
        /// </summary>
        public static System.Drawing.Image BrowserMemuDefaultDown { get; private set; }
        public static System.Drawing.Image BrowserMemuDefaultHover { get; private set; }
        public static System.Drawing.Image BrowserMemuDefaultNormal { get; private set; }

        public static System.Drawing.Image BrowserMemuIEDown { get; private set; }
        public static System.Drawing.Image BrowserMemuIEHover { get; private set; }
        public static System.Drawing.Image BrowserMemuIENormal { get; private set; }

        public static System.Drawing.Image BrowserMemuChromeDown { get; private set; }
        public static System.Drawing.Image BrowserMemuChromeHover { get; private set; }
        public static System.Drawing.Image BrowserMemuChromeNormal { get; private set; }

        public static System.Drawing.Image BrowserMemuFirefoxDown { get; private set; }
        public static System.Drawing.Image BrowserMemuFirefoxHover { get; private set; }
        public static System.Drawing.Image BrowserMemuFirefoxNormal { get; private set; }

        public static System.Drawing.Image BrowserMemuSafariDown { get; private set; }
        public static System.Drawing.Image BrowserMemuSafariHover { get; private set; }
        public static System.Drawing.Image BrowserMemuSafariNormal { get; private set; }

        public static System.Drawing.Image BrowserMemuiOSDown { get; private set; }
        public static System.Drawing.Image BrowserMemuiOSHover { get; private set; }
        public static System.Drawing.Image BrowserMemuiOSNormal { get; private set; }

        public static System.Drawing.Image BrowserMemuAndroidDown { get; private set; }
        public static System.Drawing.Image BrowserMemuAndroidHover { get; private set; }
        public static System.Drawing.Image BrowserMemuAndroidNormal { get; private set; }

        /// <summary>
        /// The window-frame buttons use short resource stems: min, max, orig for Restore, and
        /// close. Close shares no resource with the tab close button above, which reads
        /// browser_close.
        /// </summary>
        public static System.Drawing.Image FormButtonMinimizeNormal { get; private set; }
        public static System.Drawing.Image FormButtonMinimizeHover { get; private set; }
        public static System.Drawing.Image FormButtonMinimizeDown { get; private set; }

        public static System.Drawing.Image FormButtonMaximizeNormal { get; private set; }
        public static System.Drawing.Image FormButtonMaximizeHover { get; private set; }
        public static System.Drawing.Image FormButtonMaximizeDown { get; private set; }

        public static System.Drawing.Image FormButtonRestoreNormal { get; private set; }
        public static System.Drawing.Image FormButtonRestoreHover { get; private set; }
        public static System.Drawing.Image FormButtonRestoreDown { get; private set; }

        public static System.Drawing.Image FormButtonCloseNormal { get; private set; }
        public static System.Drawing.Image FormButtonCloseHover { get; private set; }
        public static System.Drawing.Image FormButtonCloseDown { get; private set; }

        /// <summary>
        /// The convert check, radio and format-arrow images are read from the check, select and
        /// convert_file_format_arrow resources. The radio resources repeat the state word, as in
        /// select_down_down.
        /// </summary>
        public static System.Drawing.Image ConvertButtonCheckDown { get; private set; }
        public static System.Drawing.Image ConvertButtonCheckHover { get; private set; }
        public static System.Drawing.Image ConvertButtonCheckNormal { get; private set; }

        public static System.Drawing.Image ConvertButtonRadioDown { get; private set; }
        public static System.Drawing.Image ConvertButtonRadioHover { get; private set; }
        public static System.Drawing.Image ConvertButtonRadioNormal { get; private set; }

        public static System.Drawing.Image ConvertButtonFileFormatArrowDown { get; private set; }
        public static System.Drawing.Image ConvertButtonFileFormatArrowHover { get; private set; }
        public static System.Drawing.Image ConvertButtonFileFormatArrowNormal { get; private set; }

        /// <summary>
        /// Refresh calls this at its end, after the scale-dependent set has been assigned. Anything
        /// assigned here would replace what RefreshLarge or RefreshNormal set. The body is empty,
        /// so the call changes no property.
        /// </summary>
        private static void RefreshCommon()
        {
        }

        /// <summary>
        /// The runtime runs this once, before the first access to any Images member. Every property
        /// is therefore assigned before a caller can read one, and none is seen as null in the
        /// normal path.
        /// </summary>
        static Images()
        {
            // The static constructor uses the same public Refresh that callers use, so the first
            // load and any later reload follow the same path and the same order.
            Refresh();
        }

        /// <summary>
        /// Rebuilds the whole image set from the present value of DpiEx.Scaled. For example, if
        /// Scaled was false at the first load and is true at a later call,
        /// BrowserButtonAddTabNormal moves from __ResourceNormal.browser_add_tab_normal to
        /// __ResourceLarge.browser_add_tab_normal_2x, and every other property moves the same way.
        /// </summary>
        public static void Refresh()
        {
            // Scaled is read again on each call and not cached here, so a second Refresh after a
            // scale change picks the other set.
            if (DpiEx.Scaled)
            {
                RefreshLarge();
            }
            else
            {
                // RefreshNormal is the branch taken whenever Scaled is false, so it is also the
                // one used at first load when no scaling is reported.
                RefreshNormal();
            }

            // This runs last so that images common to both sizes could override either set. It
            // runs whichever branch was taken.
            RefreshCommon();
        }

        /// <summary>
        /// Assigns every property from __ResourceLarge, using the normal resource name with _2x
        /// appended. It sets exactly the same properties as RefreshNormal, so switching sizes never
        /// leaves a property holding an image from the other set. A property added here must also
        /// be added to RefreshNormal.
        /// </summary>
        private static void RefreshLarge()
        {
            BrowserButtonAddTabNormal = __ResourceLarge.browser_add_tab_normal_2x;
            BrowserButtonAddTabHover = __ResourceLarge.browser_add_tab_hover_2x;
            BrowserButtonAddTabDown = __ResourceLarge.browser_add_tab_down_2x;
            BrowserButtonCloseTabNormal = __ResourceLarge.browser_close_normal_2x;
            BrowserButtonCloseTabHover = __ResourceLarge.browser_close_hover_2x;
            BrowserButtonCloseTabDown = __ResourceLarge.browser_close_down_2x;

            // The pre and next stems map to back and forward. Keep this pairing the same in
            // RefreshNormal so both sizes show the same direction.
            BrowserButtonGoBackNormal = __ResourceLarge.browser_pre_normal_2x;
            BrowserButtonGoBackHover = __ResourceLarge.browser_pre_hover_2x;
            BrowserButtonGoBackDown = __ResourceLarge.browser_pre_down_2x;

            BrowserButtonGoForwardNormal = __ResourceLarge.browser_next_normal_2x;
            BrowserButtonGoForwardHover = __ResourceLarge.browser_next_hover_2x;
            BrowserButtonGoForwardDown = __ResourceLarge.browser_next_down_2x;

            BrowserButtonReloadNormal = __ResourceLarge.browser_refresh_normal_2x;
            BrowserButtonReloadHover = __ResourceLarge.browser_refresh_hover_2x;
            BrowserButtonReloadDown = __ResourceLarge.browser_refresh_down_2x;

            BrowserButtonStopNormal = __ResourceLarge.stop_refresh_normal_2x;
            BrowserButtonStopHover = __ResourceLarge.stop_refresh_hover_2x;
            BrowserButtonStopDown = __ResourceLarge.stop_refresh_down_2x;

            BrowserButtonAddToDownloadNormal = __ResourceLarge.add_to_download_normal_2x;
            BrowserButtonAddToDownloadHover = __ResourceLarge.add_to_download_hover_2x;
            BrowserButtonAddToDownloadDown = __ResourceLarge.add_to_download_down_2x;

            // The favicon comes from the enter image's normal state only, in the 2x size here.
            BrowserFavicon = __ResourceLarge.browser_website_enter_normal_2x;

            BrowserMemuDefaultDown = __ResourceLarge.default_down_2x;
            BrowserMemuDefaultHover = __ResourceLarge.default_hover_2x;
            BrowserMemuDefaultNormal = __ResourceLarge.default_normal_2x;

            BrowserMemuIEDown = __ResourceLarge.ie_down_2x;
            BrowserMemuIEHover = __ResourceLarge.ie_hover_2x;
            BrowserMemuIENormal = __ResourceLarge.ie_normal_2x;

            BrowserMemuChromeDown = __ResourceLarge.chrome_down_2x;
            BrowserMemuChromeHover = __ResourceLarge.chrome_hover_2x;
            BrowserMemuChromeNormal = __ResourceLarge.chrome_normal_2x;

            // The Firefox entry reads resources spelled fiefox in both sets. A rename of those
            // resources has to change both methods.
            BrowserMemuFirefoxDown = __ResourceLarge.fiefox_down_2x;
            BrowserMemuFirefoxHover = __ResourceLarge.fiefox_hover_2x;
            BrowserMemuFirefoxNormal = __ResourceLarge.fiefox_normal_2x;

            BrowserMemuSafariDown = __ResourceLarge.safari_down_2x;
            BrowserMemuSafariHover = __ResourceLarge.safari_hover_2x;
            BrowserMemuSafariNormal = __ResourceLarge.safari_normal_2x;

            // The iOS menu entry is filled from the mac resources, as it is in RefreshNormal.
            BrowserMemuiOSDown = __ResourceLarge.mac_down_2x;
            BrowserMemuiOSHover = __ResourceLarge.mac_hover_2x;
            BrowserMemuiOSNormal = __ResourceLarge.mac_normal_2x;

            BrowserMemuAndroidDown = __ResourceLarge.android_down_2x;
            BrowserMemuAndroidHover = __ResourceLarge.android_hover_2x;
            BrowserMemuAndroidNormal = __ResourceLarge.android_normal_2x;

            FormButtonMinimizeNormal = __ResourceLarge.min_normal_2x;
            FormButtonMinimizeHover = __ResourceLarge.min_hover_2x;
            FormButtonMinimizeDown = __ResourceLarge.min_down_2x;

            FormButtonMaximizeNormal = __ResourceLarge.max_normal_2x;
            FormButtonMaximizeHover = __ResourceLarge.max_hover_2x;
            FormButtonMaximizeDown = __ResourceLarge.max_down_2x;

            FormButtonRestoreNormal = __ResourceLarge.orig_normal_2x;
            FormButtonRestoreHover = __ResourceLarge.orig_hover_2x;
            FormButtonRestoreDown = __ResourceLarge.orig_down_2x;

            FormButtonCloseNormal = __ResourceLarge.close_normal_2x;
            FormButtonCloseHover = __ResourceLarge.close_hover_2x;
            FormButtonCloseDown = __ResourceLarge.close_down_2x;

            ConvertButtonCheckDown = __ResourceLarge.check_down_2x;
            ConvertButtonCheckHover = __ResourceLarge.check_hover_2x;
            ConvertButtonCheckNormal = __ResourceLarge.check_normal_2x;

            // The radio group reads the select resources with the state word doubled. The
            // property's state has to match the first state word in the name.
            ConvertButtonRadioDown = __ResourceLarge.select_down_down_2x;
            ConvertButtonRadioHover = __ResourceLarge.select_hover_hover_2x;
            ConvertButtonRadioNormal = __ResourceLarge.select_normal_normal_2x;

            // This last group closes the large set. Every property declared above has now been
            // assigned from __ResourceLarge.
            ConvertButtonFileFormatArrowDown = __ResourceLarge.convert_file_format_arrow_down_2x;
            ConvertButtonFileFormatArrowHover = __ResourceLarge.convert_file_format_arrow_hover_2x;
            ConvertButtonFileFormatArrowNormal = __ResourceLarge.convert_file_format_arrow_normal_2x;
        }

        /// <summary>
        /// Mirrors RefreshLarge, reading the same stems from __ResourceNormal without the _2x
        /// suffix. The two methods must list the same properties so that Refresh fully replaces the
        /// set in either direction.
        /// </summary>
        private static void RefreshNormal()
        {
            BrowserButtonAddTabNormal = __ResourceNormal.browser_add_tab_normal;
            BrowserButtonAddTabHover = __ResourceNormal.browser_add_tab_hover;
            BrowserButtonAddTabDown = __ResourceNormal.browser_add_tab_down;
            BrowserButtonCloseTabNormal = __ResourceNormal.browser_close_normal;
            BrowserButtonCloseTabHover = __ResourceNormal.browser_close_hover;
            BrowserButtonCloseTabDown = __ResourceNormal.browser_close_down;

            BrowserButtonGoBackNormal = __ResourceNormal.browser_pre_normal;
            BrowserButtonGoBackHover = __ResourceNormal.browser_pre_hover;
            BrowserButtonGoBackDown = __ResourceNormal.browser_pre_down;

            BrowserButtonGoForwardNormal = __ResourceNormal.browser_next_normal;
            BrowserButtonGoForwardHover = __ResourceNormal.browser_next_hover;
            BrowserButtonGoForwardDown = __ResourceNormal.browser_next_down;

            BrowserButtonReloadNormal = __ResourceNormal.browser_refresh_normal;
            BrowserButtonReloadHover = __ResourceNormal.browser_refresh_hover;
            BrowserButtonReloadDown = __ResourceNormal.browser_refresh_down;

            BrowserButtonStopNormal = __ResourceNormal.stop_refresh_normal;
            BrowserButtonStopHover = __ResourceNormal.stop_refresh_hover;
            BrowserButtonStopDown = __ResourceNormal.stop_refresh_down;

            BrowserButtonAddToDownloadNormal = __ResourceNormal.add_to_download_normal;
            BrowserButtonAddToDownloadHover = __ResourceNormal.add_to_download_hover;
            BrowserButtonAddToDownloadDown = __ResourceNormal.add_to_download_down;

            // As in the large set, the favicon uses only the normal state of the enter image.
            BrowserFavicon = __ResourceNormal.browser_website_enter_normal;

            BrowserMemuDefaultDown = __ResourceNormal.default_down;
            BrowserMemuDefaultHover = __ResourceNormal.default_hover;
            BrowserMemuDefaultNormal = __ResourceNormal.default_normal;

            BrowserMemuIEDown = __ResourceNormal.ie_down;
            BrowserMemuIEHover = __ResourceNormal.ie_hover;
            BrowserMemuIENormal = __ResourceNormal.ie_normal;

            BrowserMemuChromeDown = __ResourceNormal.chrome_down;
            BrowserMemuChromeHover = __ResourceNormal.chrome_hover;
            BrowserMemuChromeNormal = __ResourceNormal.chrome_normal;

            BrowserMemuFirefoxDown = __ResourceNormal.fiefox_down;
            BrowserMemuFirefoxHover = __ResourceNormal.fiefox_hover;
            BrowserMemuFirefoxNormal = __ResourceNormal.fiefox_normal;

            BrowserMemuSafariDown = __ResourceNormal.safari_down;
            BrowserMemuSafariHover = __ResourceNormal.safari_hover;
            BrowserMemuSafariNormal = __ResourceNormal.safari_normal;

            // The iOS properties read the mac resources here too, keeping both sizes consistent.
            BrowserMemuiOSDown = __ResourceNormal.mac_down;
            BrowserMemuiOSHover = __ResourceNormal.mac_hover;
            BrowserMemuiOSNormal = __ResourceNormal.mac_normal;

            BrowserMemuAndroidDown = __ResourceNormal.android_down;
            BrowserMemuAndroidHover = __ResourceNormal.android_hover;
            BrowserMemuAndroidNormal = __ResourceNormal.android_normal;

            FormButtonMinimizeNormal = __ResourceNormal.min_normal;
            FormButtonMinimizeHover = __ResourceNormal.min_hover;
            FormButtonMinimizeDown = __ResourceNormal.min_down;

            FormButtonMaximizeNormal = __ResourceNormal.max_normal;
            FormButtonMaximizeHover = __ResourceNormal.max_hover;
            FormButtonMaximizeDown = __ResourceNormal.max_down;

            FormButtonRestoreNormal = __ResourceNormal.orig_normal;
            FormButtonRestoreHover = __ResourceNormal.orig_hover;
            FormButtonRestoreDown = __ResourceNormal.orig_down;

            FormButtonCloseNormal = __ResourceNormal.close_normal;
            FormButtonCloseHover = __ResourceNormal.close_hover;
            FormButtonCloseDown = __ResourceNormal.close_down;

            ConvertButtonCheckDown = __ResourceNormal.check_down;
            ConvertButtonCheckHover = __ResourceNormal.check_hover;
            ConvertButtonCheckNormal = __ResourceNormal.check_normal;

            // The radio images read the same doubled-state select names as the large set, minus
            // the suffix.
            ConvertButtonRadioDown = __ResourceNormal.select_down_down;
            ConvertButtonRadioHover = __ResourceNormal.select_hover_hover;
            ConvertButtonRadioNormal = __ResourceNormal.select_normal_normal;

            ConvertButtonFileFormatArrowDown = __ResourceNormal.convert_file_format_arrow_down;
            ConvertButtonFileFormatArrowHover = __ResourceNormal.convert_file_format_arrow_hover;
            // This is the last assignment of the normal set. After it, every property points into
            // __ResourceNormal until the next Refresh with Scaled true.
            ConvertButtonFileFormatArrowNormal = __ResourceNormal.convert_file_format_arrow_normal;
        }
    }
}
