/*
 * Builds the cloud service URLs for the active region and language, and describes a cloud resource
 * record. InitUrls chooses a base address from the test flag, the region flag and the language
 * code, then derives the product, purchase and videos URLs from it. Until InitUrls runs, all four
 * URLs stay null.
 */
namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    public static class RecCloudUrls
    {
        private static string devEndPointInside = "https://dev-cn.cloud.example";
        private static string devEndPointOverside = "https://dev-intl.cloud.example";

        public static string ProductUrl
        {
            get; set;
        }

        public static string PurchaseUrl
        {
            get; set;
        }

        public static string VideosUrl
        {
            get; set;
        }

        public static string EndPoint
        {
            get; set;
        }

        //是否是中国区域
        public static void InitUrls(string langcode, bool isChineseRegion)
        {
            // The test flag only switches between the development hosts and the production hosts;
            // the language rules that follow are the same for both.
            if (RecCloudServiceConfig.IsTest)
            {
                if (isChineseRegion)
                {
                    EndPoint = devEndPointInside;
                }
                else
                {
                    EndPoint = devEndPointOverside;
                    langcode = langcode=="da"?"dk":langcode;
                    if (langcode == "en" || langcode == "zh")
                    {
                        // EndPoint was set just above, so this line leaves it unchanged.
                        EndPoint = EndPoint ?? "";
                    }
                    else
                    {
                        EndPoint = EndPoint +"/"+ langcode;
                    }
                }
            }
            else
            {
                if (isChineseRegion)
                {
                    EndPoint = "https://cloud-cn.example";
                }
                else
                {
                    langcode = langcode == "da" ? "dk" : langcode;
                    if (langcode == "en" || langcode == "zh")
                    {
                        EndPoint = "https://cloud.example";
                    }
                    else
                    {
                        EndPoint = "https://cloud.example/"+ langcode;
                    }
                }
               
            }

            ProductUrl = EndPoint;
            PurchaseUrl = EndPoint + "/vip";
            VideosUrl = EndPoint + "/user";

        }

    }

    /// <summary>
    /// Adds the file fields of a stored resource to the OSS base type; duration and size are
    /// unsigned.
    /// </summary>
    class OssResourceData : Oss.Models.OssResourceDataBase
    {
        public string filename { get; set; }

        public string cover_url { get; set; }

        public ulong duration { get; set; }

        public ulong size { get; set; }

        public int type { get; set; }

        public string uniqid { get; set; }
    }
}
