/*
 * Builds the URLs the editor opens: fixed links, product pages from App.ProductInfo, a support
 * chat page chosen by language, and an online recorder page. The recorder URL is EndPoint plus an
 * optional language segment and a query string, built by GetUserUrl through CombinLangCode and
 * Combine. EndPoint is only set by InitEndpoint, which has to run before any recorder URL is
 * built.
 */
using System.Collections.Generic;
using System.Linq;

namespace Zenvitor.LightEditorPro
{
    static class Urls
    {
        /// <summary>
        /// Lower-case language names for which the recorder URL uses the English language code
        /// instead of the app language.
        /// </summary>
        public static List<string> SpecialLangs = new List<string>() { "korean", "indonesian", "slovenian", "greek", "russian", "arabic" };

        private static string endPointInside = "https://videocloud-cn.example";
        private static string endPointOverside = "https://videocloud.example";
        

        public static string HomePage => App.ProductInfo.HomeUrl;
        public static string Purchase => App.ProductInfo.StoreUrl;
        /// <summary>
        /// Translate into other languages by AI
        /// </summary>
        public static string AiTranslation => "http://r.vendor-cdn.example/nol7?apptype=win-lightvideoeditor ";

        /// <summary>
        /// AI editing: generate video by chat
        /// </summary>
        public static string AiChatVideoUrl => "http://r.vendor-cdn.example/dw4o?apptype=win-lightvideoeditor";

        public static string OnlineRecorderUrl
        {
            get
            {
                // The language is lower-cased first, so a setting such as "Russian" matches
                // "russian".
                if(SpecialLangs.Contains(AppSettings.Language.ToLower()))
                {
                    return GetUserUrl(Zenvitor.CommUtilities.Native.Lang.GetLangCode("English"), Models.VipInfo.ApiToken, Models.VipInfo.Uid) ?? "";
                }
                else
                {
                    return GetUserUrl(Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language), Models.VipInfo.ApiToken, Models.VipInfo.Uid) ?? "";
                }
            }
        }

        public static string OnlineService
        {
            get
            {
                // Both sides are upper-cased, so the match ignores letter case.
                if (AppSettings.Language.ToUpper() == "ChineseSimplified".ToUpper())
                {
                    return "https://www.vendor-cn.example/rec-live-chat";
                }

                return "https://direct.lc.chat/LIVECHAT_LICENSE_ID/";
            }
        }

        public static string TutorialUrl => "http://r.vendor-cdn.example/4b1e";

        public static string EndPoint { get; set; }

        internal static void InitEndpoint(bool isChineseRegion)
        {
            if (isChineseRegion)
            {
                EndPoint = endPointInside;
            }
            else
            {
                EndPoint = endPointOverside;
            }
        }

        public static string GetUserUrl(string langcode, string apiToken, string uid)
        {
            // Outside the Chinese region, with EndPoint E, the code "fr" gives
            // E/fr/free-online-recorder and "en" gives E/free-online-recorder.
            var url = CombinLangCode(langcode, App.IsChineseRegion) + "/free-online-recorder";
            if (!string.IsNullOrEmpty(apiToken) && !string.IsNullOrEmpty(uid))
            {
                // The user's uid and token go into the query only when both are non-empty;
                // otherwise only the apptype pair is appended.
                var query = Zenvitor.CommUtilities.Services.Helper.Utils.ParseQueryStringFromDictionary(new Dictionary<object, object>
                {
                    { "uid", uid},
                    { "api_token", apiToken},
                    {"apptype", "win-lightvideoeditor" }
                });

                url = Combine(url, query);
            }
            else
            {
                url = Combine(url, "apptype=win-lightvideoeditor");
            }

            return url;
        }

        internal static string CombinLangCode(string langcode, bool isChineseRegion)
        {
            // In the Chinese region the language code is ignored and the bare EndPoint is
            // returned.
            if (!isChineseRegion)
            {
                // "da" is rewritten to "dk" before use as a path segment, and "en" and "zh" add no
                // segment.
                langcode = langcode == "da" ? "dk" : langcode;
                if (langcode == "en" || langcode == "zh")
                {
                    return EndPoint;
                }
                else
                {
                    return EndPoint + "/" + langcode;
                }
            }

            return EndPoint;
        }

        public static string Combine(string url, string query)
        {
            // An empty query returns the URL unchanged without parsing it.
            if (string.IsNullOrEmpty(query))
            {
                return url;
            }

            if(string.IsNullOrEmpty(new System.Uri(url).Query))
            {
                return url + "?" + query;
            }
            else
            {
                return url + "&" + query;
            }
        }
    }
}
