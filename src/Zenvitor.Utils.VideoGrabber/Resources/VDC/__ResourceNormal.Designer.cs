namespace Zenvitor.Utils.VideoGrabber.Resources.VDC
{
    /// <summary>
    /// The images of __ResourceNormal.resx, one property each.
    /// </summary>
    internal class __ResourceNormal
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager =>
            resourceMan ?? (resourceMan = new global::System.Resources.ResourceManager("Zenvitor.Utils.VideoGrabber.Resources.VDC.__ResourceNormal", typeof(__ResourceNormal).Assembly));

        internal static global::System.Globalization.CultureInfo Culture { get; set; }

        private static global::System.Drawing.Bitmap Get(string name) => (global::System.Drawing.Bitmap)ResourceManager.GetObject(name, Culture);

        internal static global::System.Drawing.Bitmap add_to_download_down => Get("add_to_download_down");
        internal static global::System.Drawing.Bitmap add_to_download_hover => Get("add_to_download_hover");
        internal static global::System.Drawing.Bitmap add_to_download_normal => Get("add_to_download_normal");
        internal static global::System.Drawing.Bitmap android_down => Get("android_down");
        internal static global::System.Drawing.Bitmap android_hover => Get("android_hover");
        internal static global::System.Drawing.Bitmap android_normal => Get("android_normal");
        internal static global::System.Drawing.Bitmap browser_add_tab_down => Get("browser_add_tab_down");
        internal static global::System.Drawing.Bitmap browser_add_tab_hover => Get("browser_add_tab_hover");
        internal static global::System.Drawing.Bitmap browser_add_tab_normal => Get("browser_add_tab_normal");
        internal static global::System.Drawing.Bitmap browser_close_down => Get("browser_close_down");
        internal static global::System.Drawing.Bitmap browser_close_hover => Get("browser_close_hover");
        internal static global::System.Drawing.Bitmap browser_close_normal => Get("browser_close_normal");
        internal static global::System.Drawing.Bitmap browser_next_down => Get("browser_next_down");
        internal static global::System.Drawing.Bitmap browser_next_hover => Get("browser_next_hover");
        internal static global::System.Drawing.Bitmap browser_next_normal => Get("browser_next_normal");
        internal static global::System.Drawing.Bitmap browser_pre_down => Get("browser_pre_down");
        internal static global::System.Drawing.Bitmap browser_pre_hover => Get("browser_pre_hover");
        internal static global::System.Drawing.Bitmap browser_pre_normal => Get("browser_pre_normal");
        internal static global::System.Drawing.Bitmap browser_refresh_down => Get("browser_refresh_down");
        internal static global::System.Drawing.Bitmap browser_refresh_hover => Get("browser_refresh_hover");
        internal static global::System.Drawing.Bitmap browser_refresh_normal => Get("browser_refresh_normal");
        internal static global::System.Drawing.Bitmap browser_website_enter_normal => Get("browser_website_enter_normal");
        internal static global::System.Drawing.Bitmap check_down => Get("check_down");
        internal static global::System.Drawing.Bitmap check_hover => Get("check_hover");
        internal static global::System.Drawing.Bitmap check_normal => Get("check_normal");
        internal static global::System.Drawing.Bitmap chrome_down => Get("chrome_down");
        internal static global::System.Drawing.Bitmap chrome_hover => Get("chrome_hover");
        internal static global::System.Drawing.Bitmap chrome_normal => Get("chrome_normal");
        internal static global::System.Drawing.Bitmap close_down => Get("close_down");
        internal static global::System.Drawing.Bitmap close_hover => Get("close_hover");
        internal static global::System.Drawing.Bitmap close_normal => Get("close_normal");
        internal static global::System.Drawing.Bitmap convert_file_format_arrow_down => Get("convert_file_format_arrow_down");
        internal static global::System.Drawing.Bitmap convert_file_format_arrow_hover => Get("convert_file_format_arrow_hover");
        internal static global::System.Drawing.Bitmap convert_file_format_arrow_normal => Get("convert_file_format_arrow_normal");
        internal static global::System.Drawing.Bitmap default_down => Get("default_down");
        internal static global::System.Drawing.Bitmap default_hover => Get("default_hover");
        internal static global::System.Drawing.Bitmap default_normal => Get("default_normal");
        internal static global::System.Drawing.Bitmap fiefox_down => Get("fiefox_down");
        internal static global::System.Drawing.Bitmap fiefox_hover => Get("fiefox_hover");
        internal static global::System.Drawing.Bitmap fiefox_normal => Get("fiefox_normal");
        internal static global::System.Drawing.Bitmap ie_down => Get("ie_down");
        internal static global::System.Drawing.Bitmap ie_hover => Get("ie_hover");
        internal static global::System.Drawing.Bitmap ie_normal => Get("ie_normal");
        internal static global::System.Drawing.Bitmap mac_down => Get("mac_down");
        internal static global::System.Drawing.Bitmap mac_hover => Get("mac_hover");
        internal static global::System.Drawing.Bitmap mac_normal => Get("mac_normal");
        internal static global::System.Drawing.Bitmap max_down => Get("max_down");
        internal static global::System.Drawing.Bitmap max_hover => Get("max_hover");
        internal static global::System.Drawing.Bitmap max_normal => Get("max_normal");
        internal static global::System.Drawing.Bitmap min_down => Get("min_down");
        internal static global::System.Drawing.Bitmap min_hover => Get("min_hover");
        internal static global::System.Drawing.Bitmap min_normal => Get("min_normal");
        internal static global::System.Drawing.Bitmap orig_down => Get("orig_down");
        internal static global::System.Drawing.Bitmap orig_hover => Get("orig_hover");
        internal static global::System.Drawing.Bitmap orig_normal => Get("orig_normal");
        internal static global::System.Drawing.Bitmap safari_down => Get("safari_down");
        internal static global::System.Drawing.Bitmap safari_hover => Get("safari_hover");
        internal static global::System.Drawing.Bitmap safari_normal => Get("safari_normal");
        internal static global::System.Drawing.Bitmap select_down_down => Get("select_down_down");
        internal static global::System.Drawing.Bitmap select_hover_hover => Get("select_hover_hover");
        internal static global::System.Drawing.Bitmap select_normal_normal => Get("select_normal_normal");
        internal static global::System.Drawing.Bitmap stop_refresh_down => Get("stop_refresh_down");
        internal static global::System.Drawing.Bitmap stop_refresh_hover => Get("stop_refresh_hover");
        internal static global::System.Drawing.Bitmap stop_refresh_normal => Get("stop_refresh_normal");
    }
}
