/*
 * Builds website page links for the current environment. InitEndpoint, called from
 * RecCloudServiceConfig.InitConfig, fills EndPoint and MyAccountUrl from the four test/production
 * and China/overseas constants. Each Get...Url method then takes EndPoint through CombinLangCode,
 * which adds a language segment only outside China and not for en or zh. It then appends a fixed
 * page path and adds uid and api_token as a query when both are given. Before InitEndpoint runs,
 * EndPoint is null, so the links lack a host.
 */
using Zenvitor.CommUtilities.Services.Helper;
using System;
using System.Collections.Generic;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// RecCloud官网的
    /// </summary>
    public static class RecCloudUrls
    {
        /// <summary>
        ///  已弃置 产品列表页链接
        /// </summary>
        [Obsolete("请独立使用 GetProductUrl 方法获取需要的链接",true)]
        public static string ProductUrl { get; set; }
        /// <summary>
        /// 已弃置 购买页面链接
        /// </summary>
        [Obsolete("请独立使用 GetPurchaseUrl 方法获取需要的链接", true)]
        public static string PurchaseUrl { get; set; }

        /// <summary>
        /// 已弃置 videos页面链接
        /// </summary>
        [Obsolete("请独立使用 GetUserUrl 方法获取需要的链接", true)]
        public static string VideosUrl { get; set; }//有时可能是在线剪辑

        /// <summary>
        /// 已弃置 视频处理页面链接
        /// </summary>
        [Obsolete("请独立使用 GetTrimVideoUrl 方法获取需要的链接", true)]
        public static string TrimVideoUrl { get; set; }//个人视频管理页面和在线剪辑不可同时弹出

        /// <summary>
        /// 端点地址，根据环境会有不同
        /// </summary>
        public static string EndPoint { get; set; }

        /// <summary>
        /// “我的帐户”url
        /// </summary>
        public static string MyAccountUrl { get; set; }

        /// <summary>
        /// 获取产品页链接
        /// </summary>
        /// <param name="langcode"></param>
        /// <param name="apiToken"></param>
        /// <param name="uid"></param>
        /// <returns></returns>
        public static string GetProductUrl(string langcode, string apiToken = "", string uid = "")
        {
            // The ?? only matters when CombinLangCode returns EndPoint while it is still null; the
            // result is then an empty string.
            var url = CombinLangCode(langcode, RecCloudServiceConfig.IsChineseRegion) ?? "";
            // Both apiToken and uid must be non-empty; if either is missing, the link is returned
            // without any query.
            if (!string.IsNullOrEmpty(apiToken) && !string.IsNullOrEmpty(uid))
            {
                // The query text comes from Utils.ParseQueryStringFromDictionary and is attached
                // with ? or & by UrlHelper.Combine, depending on whether the base already has a
                // query.
                var param = new Dictionary<object, object>() { { "uid", uid }, { "api_token", apiToken } };
                var urlQuery = Zenvitor.CommUtilities.Services.Helper.Utils.ParseQueryStringFromDictionary(param);
                url = UrlHelper.Combine(url, urlQuery);
            }
            return url;
        }

        /// <summary>
        /// 获取用户页链接
        /// </summary>
        /// <param name="langcode"></param>
        /// <param name="apiToken"></param>
        /// <param name="uid"></param>
        /// <returns></returns>
        public static string GetUserUrl(string langcode, string apiToken, string uid)
        {
            // Example after InitEndpoint(false, false) with langcode "fr": EndPoint + "/fr/user".
            // With "en" the segment is dropped, giving EndPoint + "/user".
            string url = CombinLangCode(langcode, RecCloudServiceConfig.IsChineseRegion) + "/user";
            if (!string.IsNullOrEmpty(apiToken) && !string.IsNullOrEmpty(uid))
            {
                var param = new Dictionary<object, object>() { { "uid", uid }, { "api_token", apiToken } };
                var urlQuery = Zenvitor.CommUtilities.Services.Helper.Utils.ParseQueryStringFromDictionary(param);
                url = UrlHelper.Combine(url, urlQuery);
            }
            return url;
        }

        /// <summary>
        /// 获取购买页链接
        /// </summary>
        /// <param name="langcode"></param>
        /// <param name="apiToken"></param>
        /// <param name="uid"></param>
        /// <returns></returns>
        public static string GetPurchaseUrl(string langcode, string apiToken, string uid)
        {
            // Same pattern with the /vip path. In the China region the language is ignored, so any
            // langcode gives EndPoint + "/vip".
            string url = CombinLangCode(langcode, RecCloudServiceConfig.IsChineseRegion) + "/vip";
            if (!string.IsNullOrEmpty(apiToken) && !string.IsNullOrEmpty(uid))
            {
                var param = new Dictionary<object, object>() { { "uid", uid }, { "api_token", apiToken } };
                var urlQuery = Zenvitor.CommUtilities.Services.Helper.Utils.ParseQueryStringFromDictionary(param);
                url = UrlHelper.Combine(url, urlQuery);
            }

            return url;
        }

        /// <summary>
        /// 获取视频处理页链接
        /// </summary>
        /// <param name="langcode"></param>
        /// <param name="apiToken"></param>
        /// <param name="uid"></param>
        /// <returns></returns>
        public static string GetTrimVideoUrl(string langcode, string apiToken, string uid)
        {
            // The trim page path follows the same query rule as GetUserUrl.
            string url = CombinLangCode(langcode, RecCloudServiceConfig.IsChineseRegion) + "/trim-video-online";
            if (!string.IsNullOrEmpty(apiToken) && !string.IsNullOrEmpty(uid))
            {
                var param = new Dictionary<object, object>() { { "uid", uid }, { "api_token", apiToken } };
                var urlQuery = Zenvitor.CommUtilities.Services.Helper.Utils.ParseQueryStringFromDictionary(param);
                url = UrlHelper.Combine(url, urlQuery);
            }
            return url;
        }

        /// <summary>
        /// 获取在线视频编辑页链接
        /// </summary>
        /// <param name="langcode"></param>
        /// <param name="apiToken"></param>
        /// <param name="uid"></param>
        /// <returns></returns>
        public static string GetOnlineVideoEditorUrl(string langcode, string apiToken, string uid)
        {
            string url = CombinLangCode(langcode, RecCloudServiceConfig.IsChineseRegion) + "/online-video-editor";
            if (!string.IsNullOrEmpty(apiToken) && !string.IsNullOrEmpty(uid))
            {
                var param = new Dictionary<object, object>() { { "uid", uid }, { "api_token", apiToken } };
                var urlQuery = Zenvitor.CommUtilities.Services.Helper.Utils.ParseQueryStringFromDictionary(param);
                url = UrlHelper.Combine(url, urlQuery);
            }
            return url;
        }

        /// <summary>
        /// 获取账户中心链接
        /// </summary>
        /// <param name="langcode"></param>
        /// <param name="apiToken"></param>
        /// <param name="uid"></param>
        /// <returns></returns>
        public static string GetMyAccountUrl(string langcode, string apiToken, string uid)
        {
            // Built from EndPoint plus /account, not from the MyAccountUrl property set by
            // InitEndpoint, so the two can differ.
            string url = CombinLangCode(langcode, RecCloudServiceConfig.IsChineseRegion) + "/account";
            if (!string.IsNullOrEmpty(apiToken) && !string.IsNullOrEmpty(uid))
            {
                var param = new Dictionary<object, object>() { { "uid", uid }, { "api_token", apiToken } };
                var urlQuery = Zenvitor.CommUtilities.Services.Helper.Utils.ParseQueryStringFromDictionary(param);
                url = UrlHelper.Combine(url, urlQuery);
            }
            return url;
        }


        /// <summary>
        /// Test hosts for China and overseas; InitEndpoint copies one of them into EndPoint.
        /// </summary>
        private static string devEndPointInside = "https://dev-cn.videoportal.example";
        private static string devEndPointOverside = "https://dev-intl.videoportal.example";

        private static string endPointInside = "https://cn.videoportal.example";
        private static string endPointOverside = "https://www.videoportal.example";

        /// <summary>
        /// Both test account URLs are the same string, so in test mode MyAccountUrl does not depend
        /// on the region.
        /// </summary>
        private static string devMyAccountInside = "https://dev-account.videoportal.example/";
        private static string devMyAccountOverside = "https://dev-account.videoportal.example/";

        /// <summary>
        /// The production account URLs already contain a query, so UrlHelper.Combine would join
        /// further parameters to them with &amp;.
        /// </summary>
        private static string myAccountInside = "https://cn.videoportal.example/account?subroute=my-account";
        private static string myAccountOverside = "https://www.videoportal.example/account?subroute=my-account";


        /// <summary>
        /// Only sets EndPoint and MyAccountUrl. It does not change IsChineseRegion, which the link
        /// builders read separately from RecCloudServiceConfig.
        /// </summary>
        internal static void InitEndpoint(bool isTest, bool isChineseRegion)
        {
            if(isTest)
            {
                if (isChineseRegion)
                {
                    EndPoint = devEndPointInside;
                    MyAccountUrl = devMyAccountInside;
                }
                else
                {
                    EndPoint = devEndPointOverside;
                    MyAccountUrl = devMyAccountOverside;
                }
            }
            else
            {
                if (isChineseRegion)
                {
                    EndPoint = endPointInside;
                    MyAccountUrl = myAccountInside;
                }
                else
                {
                    EndPoint = endPointOverside;
                    MyAccountUrl = myAccountOverside;
                }
            }
        }

        /// <summary>
        /// Example outside China: "de" gives EndPoint + "/de", "da" is first turned into "dk"
        /// giving EndPoint + "/dk", and "en" or "zh" give EndPoint alone. Comparisons are exact, so
        /// "EN" yields EndPoint + "/EN".
        /// </summary>
        internal static string CombinLangCode(string langcode, bool isChineseRegion)
        {
            if(isChineseRegion)
            {
                // In the China region the language code is ignored entirely.
                return EndPoint;
            }
            else
            {
                langcode = langcode == "da" ? "dk" : langcode;
                return langcode == "en" || langcode == "zh" ? EndPoint : EndPoint + "/" + langcode;
            }

        }
    }
}
