namespace Zenvitor.Utils.VideoGrabber.Resources.VDC
{
    /// <summary>
    /// The images of __ResourceLarge.resx, one property each.
    /// </summary>
    internal class __ResourceLarge
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager =>
            resourceMan ?? (resourceMan = new global::System.Resources.ResourceManager("Zenvitor.Utils.VideoGrabber.Resources.VDC.__ResourceLarge", typeof(__ResourceLarge).Assembly));

        internal static global::System.Globalization.CultureInfo Culture { get; set; }

        private static global::System.Drawing.Bitmap Get(string name) => (global::System.Drawing.Bitmap)ResourceManager.GetObject(name, Culture);

        internal static global::System.Drawing.Bitmap add_to_download_down_2x => Get("add_to_download_down_2x");
        internal static global::System.Drawing.Bitmap add_to_download_hover_2x => Get("add_to_download_hover_2x");
        internal static global::System.Drawing.Bitmap add_to_download_normal_2x => Get("add_to_download_normal_2x");
        internal static global::System.Drawing.Bitmap android_down_2x => Get("android_down_2x");
        internal static global::System.Drawing.Bitmap android_hover_2x => Get("android_hover_2x");
        internal static global::System.Drawing.Bitmap android_normal_2x => Get("android_normal_2x");
        internal static global::System.Drawing.Bitmap browser_add_tab_down_2x => Get("browser_add_tab_down_2x");
        internal static global::System.Drawing.Bitmap browser_add_tab_hover_2x => Get("browser_add_tab_hover_2x");
        internal static global::System.Drawing.Bitmap browser_add_tab_normal_2x => Get("browser_add_tab_normal_2x");
        internal static global::System.Drawing.Bitmap browser_close_down_2x => Get("browser_close_down_2x");
        internal static global::System.Drawing.Bitmap browser_close_hover_2x => Get("browser_close_hover_2x");
        internal static global::System.Drawing.Bitmap browser_close_normal_2x => Get("browser_close_normal_2x");
        internal static global::System.Drawing.Bitmap browser_next_down_2x => Get("browser_next_down_2x");
        internal static global::System.Drawing.Bitmap browser_next_hover_2x => Get("browser_next_hover_2x");
        internal static global::System.Drawing.Bitmap browser_next_normal_2x => Get("browser_next_normal_2x");
        internal static global::System.Drawing.Bitmap browser_pre_down_2x => Get("browser_pre_down_2x");
        internal static global::System.Drawing.Bitmap browser_pre_hover_2x => Get("browser_pre_hover_2x");
        internal static global::System.Drawing.Bitmap browser_pre_normal_2x => Get("browser_pre_normal_2x");
        internal static global::System.Drawing.Bitmap browser_refresh_down_2x => Get("browser_refresh_down_2x");
        internal static global::System.Drawing.Bitmap browser_refresh_hover_2x => Get("browser_refresh_hover_2x");
        internal static global::System.Drawing.Bitmap browser_refresh_normal_2x => Get("browser_refresh_normal_2x");
        internal static global::System.Drawing.Bitmap browser_website_enter_normal_2x => Get("browser_website_enter_normal_2x");
        internal static global::System.Drawing.Bitmap check_down_2x => Get("check_down_2x");
        internal static global::System.Drawing.Bitmap check_hover_2x => Get("check_hover_2x");
        internal static global::System.Drawing.Bitmap check_normal_2x => Get("check_normal_2x");
        internal static global::System.Drawing.Bitmap chrome_down_2x => Get("chrome_down_2x");
        internal static global::System.Drawing.Bitmap chrome_hover_2x => Get("chrome_hover_2x");
        internal static global::System.Drawing.Bitmap chrome_normal_2x => Get("chrome_normal_2x");
        internal static global::System.Drawing.Bitmap close_down_2x => Get("close_down_2x");
        internal static global::System.Drawing.Bitmap close_hover_2x => Get("close_hover_2x");
        internal static global::System.Drawing.Bitmap close_normal_2x => Get("close_normal_2x");
        internal static global::System.Drawing.Bitmap convert_file_format_arrow_down_2x => Get("convert_file_format_arrow_down_2x");
        internal static global::System.Drawing.Bitmap convert_file_format_arrow_hover_2x => Get("convert_file_format_arrow_hover_2x");
        internal static global::System.Drawing.Bitmap convert_file_format_arrow_normal_2x => Get("convert_file_format_arrow_normal_2x");
        internal static global::System.Drawing.Bitmap default_down_2x => Get("default_down_2x");
        internal static global::System.Drawing.Bitmap default_hover_2x => Get("default_hover_2x");
        internal static global::System.Drawing.Bitmap default_normal_2x => Get("default_normal_2x");
        internal static global::System.Drawing.Bitmap fiefox_down_2x => Get("fiefox_down_2x");
        internal static global::System.Drawing.Bitmap fiefox_hover_2x => Get("fiefox_hover_2x");
        internal static global::System.Drawing.Bitmap fiefox_normal_2x => Get("fiefox_normal_2x");
        internal static global::System.Drawing.Bitmap ie_down_2x => Get("ie_down_2x");
        internal static global::System.Drawing.Bitmap ie_hover_2x => Get("ie_hover_2x");
        internal static global::System.Drawing.Bitmap ie_normal_2x => Get("ie_normal_2x");
        internal static global::System.Drawing.Bitmap mac_down_2x => Get("mac_down_2x");
        internal static global::System.Drawing.Bitmap mac_hover_2x => Get("mac_hover_2x");
        internal static global::System.Drawing.Bitmap mac_normal_2x => Get("mac_normal_2x");
        internal static global::System.Drawing.Bitmap max_down_2x => Get("max_down_2x");
        internal static global::System.Drawing.Bitmap max_hover_2x => Get("max_hover_2x");
        internal static global::System.Drawing.Bitmap max_normal_2x => Get("max_normal_2x");
        internal static global::System.Drawing.Bitmap min_down_2x => Get("min_down_2x");
        internal static global::System.Drawing.Bitmap min_hover_2x => Get("min_hover_2x");
        internal static global::System.Drawing.Bitmap min_normal_2x => Get("min_normal_2x");
        internal static global::System.Drawing.Bitmap orig_down_2x => Get("orig_down_2x");
        internal static global::System.Drawing.Bitmap orig_hover_2x => Get("orig_hover_2x");
        internal static global::System.Drawing.Bitmap orig_normal_2x => Get("orig_normal_2x");
        internal static global::System.Drawing.Bitmap safari_down_2x => Get("safari_down_2x");
        internal static global::System.Drawing.Bitmap safari_hover_2x => Get("safari_hover_2x");
        internal static global::System.Drawing.Bitmap safari_normal_2x => Get("safari_normal_2x");
        internal static global::System.Drawing.Bitmap select_down_down_2x => Get("select_down_down_2x");
        internal static global::System.Drawing.Bitmap select_hover_hover_2x => Get("select_hover_hover_2x");
        internal static global::System.Drawing.Bitmap select_normal_normal_2x => Get("select_normal_normal_2x");
        internal static global::System.Drawing.Bitmap stop_refresh_down_2x => Get("stop_refresh_down_2x");
        internal static global::System.Drawing.Bitmap stop_refresh_hover_2x => Get("stop_refresh_hover_2x");
        internal static global::System.Drawing.Bitmap stop_refresh_normal_2x => Get("stop_refresh_normal_2x");
    }
}
