/*
 * Picks the video service's base address once, when the class is first used. The choice depends on
 * the test-endpoint flag, the region and the language code, and the product, purchase ("/vip") and
 * videos ("/user") addresses are derived from it. Later changes to language or region do not reach
 * these properties unless they are set again.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services.RecCloud;

namespace Zenvitor.ScreenRecorderPro3
{
    static class RecCloudUrls
    {
        private static string devEndPointInside = "https://dev-inside.videohost.example";
        private static string devEndPointOverside = "https://dev-outside.videohost.example";

        public static string ProductUrl { get; set; }

        public static string PurchaseUrl { get; set; }

        public static string VideosUrl { get; set; }

        public static string EndPoint { get; set; }

        static RecCloudUrls()
        {
            if (AppSettings.UseTestEndPoint)
            {
                if (Config.IsChineseRegion)
                {
                    EndPoint = devEndPointInside;
                }
                else {
                    EndPoint = devEndPointOverside;
                    var code = RecCloudLangHelper.GetLangCode(AppSettings.Language);
                    // The codes "en" and "zh" use the bare endpoint, and any other code is
                    // appended as a path segment, e.g. "de" gives endpoint + "/de". Chinese-region
                    // endpoints never get a language suffix.
                    if (code == "en" || code == "zh")
                        EndPoint = EndPoint ?? "";
                    else
                        EndPoint += "/" + code;
                }
            }
            else {
                if (Config.IsChineseRegion)
                {
                    EndPoint = "https://videohost-cn.example";
                }
                else {
                    
                    var code = RecCloudLangHelper.GetLangCode(AppSettings.Language);
                    if(code == "en" || code == "zh")
                        EndPoint = "https://videohost.example";
                    else
                        EndPoint = "https://videohost.example/" + code;
                }
            }
            ProductUrl = EndPoint;
            PurchaseUrl = EndPoint + "/vip";
            VideosUrl = EndPoint + "/user";
        }
    }
}
