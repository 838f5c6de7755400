/*
 * Loads product and company descriptions from embedded JSON resources into static lookup tables on
 * first use, then answers queries by product id, language and edition type. Three lazy
 * initializers each fill their own table under their own lock: company info per language code,
 * each product's localized entries per language code, and special-edition entries keyed by type or
 * by type plus language. The getters turn a language name into a code through LangHelper and pick
 * the matching entry. If none matches they fall back to English, the "default" company entry or
 * the "saas" edition, and fill empty fields from those fallbacks. They return the cached
 * instances, so fields filled in one call persist for later calls.
 */
using Zenvitor.CommUtilities.Base.V2.Helpers;
using Zenvitor.CommUtilities.Base.V2.Models;
using Zenvitor.CommUtilities.Base.V2.Unlimited;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Zenvitor.CommUtilities.Base.V2.Product
{
    public class CommProduct
    {
        public static bool IsAdsVersion { get; set; } = false;

        /// <summary>
        /// Both maps are filled by InitProductInfo from CommProducts.json: product id to identify
        /// string, and product id to that product's raw items list, stored as object and possibly
        /// null.
        /// </summary>
        private static Dictionary<int, string> productIdIdentifyMap { get; set; } = null;
        private static Dictionary<int, object> productIdItemsMap { get; set; } = null;
        /// <summary>
        /// Each initializer has its own lock, so the tables load independently; InitProductInfo
        /// takes the company lock inside its own through GetCommProductInfo, always in that order.
        /// </summary>
        private static object syncLockInitProductInfo = new object();
        private static object syncLockInitCommProductInfo = new object();
        private static object syncLockInitSpecialProductInfo = new object();

        #region Internal data structure and functions

        /// <summary>
        /// Company info by language code, plus a "default" entry; all codes derived from one JSON
        /// entry share the same instance.
        /// </summary>
        private static Dictionary<string, CommProductInfo> commProductInfosDic;

        /// <summary>
        /// Builds commProductInfosDic once; repeating the null check inside the lock means
        /// concurrent first callers load it only once. The dictionary is assigned before parsing,
        /// so if parsing throws, the exception is discarded and later calls see the table as filled
        /// so far without loading again.
        /// </summary>
        private static void InitCommProductInfo()
        {
            try
            {
                lock (syncLockInitCommProductInfo)
                {
                    if (commProductInfosDic == null)
                    {
                        commProductInfosDic = new Dictionary<string, CommProductInfo>();
                        var path = "CommProductInfo.json";
                        // If the model or its "zenvitor" list is null, no language entries are
                        // added and only "default" is added below.
                        var productInfoDic = JsonConvert.DeserializeObject<CommProductInfoModel>(Utils.GetStringFromStream(Utils.GetResource(path)));
                        if (productInfoDic != null && productInfoDic.zenvitor != null)
                        {
                            foreach (var lang in productInfoDic.zenvitor)
                            {
                                CommProductInfo commProductInfo = new CommProductInfo
                                {
                                    CopyRight = lang.copyright.Replace("2016", DateTime.Now.Year.ToString()),
                                    HomeUrl = lang.homepage,
                                    SupportUrl = string.Format("{0}/{1}", lang.homepage, "support")
                                };
                                // One JSON language can yield several codes; the first entry that
                                // claims a code keeps it, and later ones are skipped.
                                var langCodes = LangHelper.GetLangCodes(lang.lang);
                                foreach (var langCode1 in langCodes)
                                {
                                    if (!commProductInfosDic.ContainsKey(langCode1))
                                    {
                                        commProductInfosDic.Add(langCode1, commProductInfo);
                                    }
                                }
                            }
                        }

                        //Default CommProductInfo
                        commProductInfosDic.Add("default", new CommProductInfo());
                    }
                }
            }
            catch (Exception e)
            {
            }
        }

        /// <summary>
        /// Returns the entry for the code LangHelper derives from langName, or the "default" entry,
        /// which holds CommProductInfo's own initializer values, when that code is absent.
        /// </summary>
        private static CommProductInfo GetCommProductInfo(string langName)
        {
            InitCommProductInfo();
            string langCode = LangHelper.GetLangCode(langName);
            if (commProductInfosDic.ContainsKey(langCode))
            {
                return commProductInfosDic[langCode];
            }
            return commProductInfosDic["default"];
        }

        /// <summary>
        /// Product id as a decimal string, mapped to that product's localized entries keyed by
        /// language code.
        /// </summary>
        private static Dictionary<string, Dictionary<string, CommProductInfo>> commProductDetailInfosDic;

        /// <summary>
        /// Loads the three product tables together and reloads if any of them is null. They are all
        /// reassigned before parsing, so after one attempt they stay non-null even if parsing fails
        /// partway. The discarded exception leaves them holding whatever was added before the
        /// failure.
        /// </summary>
        private static void InitProductInfo()
        {
            try
            {
                lock (syncLockInitProductInfo)
                {
                    if (commProductDetailInfosDic == null || productIdIdentifyMap == null || productIdItemsMap == null)
                    {
                        commProductDetailInfosDic = new Dictionary<string, Dictionary<string, CommProductInfo>>();
                        productIdIdentifyMap = new Dictionary<int, string>();
                        productIdItemsMap = new Dictionary<int, object>();

                        var wapper = JsonConvert.DeserializeObject<CommProductsModel>(Utils.GetStringFromStream(Utils.GetResource("Product.ProductInfoJson.CommProducts.json")));
                        // A product id that appears twice makes Add throw, which stops loading at
                        // that product.
                        foreach (var app in wapper.products)
                        {
                            Dictionary<string, CommProductInfo> detailDic = new Dictionary<string, CommProductInfo>();
                            productIdIdentifyMap.Add(app.id, app.identify);
                            productIdItemsMap.Add(app.id, app.items);
                            // A product without items still gets its id mappings and an empty
                            // language map.
                            if (app.items != null)
                            {
                                foreach (var item in app.items)
                                {
                                    // Brand always comes from the product, overwriting any value
                                    // the item had.
                                    item.Brand = app.brand;
                                    var lang = item.Lang;
                                    // Company info for the item's language fills only the fields
                                    // that are null or empty here.
                                    CommProductInfo comm = GetCommProductInfo(lang);
                                    if (comm != null)
                                    {
                                        if (string.IsNullOrEmpty(item.CopyRight))
                                        {
                                            item.CopyRight = comm.CopyRight;
                                        }
                                        if (string.IsNullOrEmpty(item.HomeUrl))
                                        {
                                            item.HomeUrl = comm.HomeUrl;
                                        }
                                        if (string.IsNullOrEmpty(item.SupportUrl))
                                        {
                                            item.SupportUrl = comm.SupportUrl;
                                        }
                                    }

                                    // Each language code maps to the first item of this product
                                    // that claims it.
                                    var langCodes = LangHelper.GetLangCodes(lang);
                                    foreach (var langCode in langCodes)
                                    {
                                        if (!detailDic.ContainsKey(langCode))
                                        {
                                            detailDic.Add(langCode, item);
                                        }
                                    }
                                }
                            }
                            // Keyed by the numeric id as a string; the private GetProductInfo
                            // looks up ((int)appID).ToString(), so id 166 is found under "166".
                            commProductDetailInfosDic.Add(app.id.ToString(), detailDic);
                        }
                    }
                }
            }
            catch (Exception e)
            {
            }
        }

        #endregion

        #region 特殊版本product info的内部数据结构和函数

        /// <summary>
        /// For each product id string, entries keyed by edition type alone, e.g. "T", and by type
        /// plus language, e.g. "T-fr".
        /// </summary>
        private static Dictionary<string, Dictionary<string, CommProductInfo>> specailProductDetailInfosDic;

        /// <summary>
        /// Loads special-edition data once, with the same lock, null check and discard-on-error
        /// behaviour as the other initializers.
        /// </summary>
        private static void InitSpecialProductInfo()
        {
            try
            {
                lock (syncLockInitSpecialProductInfo)
                {
                    if (specailProductDetailInfosDic == null)
                    {
                        specailProductDetailInfosDic = new Dictionary<string, Dictionary<string, CommProductInfo>>();

                        var specialProducts = JsonConvert.DeserializeObject<CommSpecialProductInfoModel>(Utils.GetStringFromStream(Utils.GetResource("CommSpecialProductInfo.json")));
                        foreach (var specialProduct in specialProducts.products)
                        {
                            Dictionary<string, CommProductInfo> comm_specail_product_dic = new Dictionary<string, CommProductInfo>();
                            if (specialProduct.items != null)
                            {
                                foreach (var spItem in specialProduct.items)
                                {
                                    spItem.Brand = specialProduct.brand;
                                    // An item without a Type is skipped together with all of its
                                    // nested Items.
                                    if (!string.IsNullOrEmpty(spItem.Type))
                                    {
                                        // The first item with a given type keeps the type-only
                                        // key.
                                        if (!comm_specail_product_dic.ContainsKey(spItem.Type))
                                        {
                                            comm_specail_product_dic.Add(spItem.Type, spItem);
                                        }

                                        if (spItem.Items != null)
                                        {
                                            foreach (var item in spItem.Items)
                                            {
                                                // The nested Lang is used as written, not passed
                                                // through LangHelper, while lookups build their key
                                                // with LangHelper.GetLangCode, so the JSON value
                                                // must equal that code to be found.
                                                if (!string.IsNullOrEmpty(item.Lang))
                                                {
                                                    item.Brand = specialProduct.brand;
                                                    // Type "T" with Lang "fr" gives the key "T-fr"; the
                                                    // first entry for a key wins.
                                                    var specialKey = string.Format("{0}-{1}", spItem.Type,item.Lang);
                                                    if (!comm_specail_product_dic.ContainsKey(specialKey))
                                                    {
                                                        comm_specail_product_dic.Add(specialKey, item);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            var appIdString = specialProduct.id.ToString();
                            // If a product id repeats, the first table stays and later ones are
                            // dropped.
                            if (!specailProductDetailInfosDic.ContainsKey(appIdString))
                            {
                                specailProductDetailInfosDic.Add(appIdString, comm_specail_product_dic);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
            }
        }

        #endregion

        #region 产品信息相关

        /// <summary>
        /// Throws KeyNotFoundException from the indexer for an id missing from the JSON, and a
        /// plain Exception when the stored identify is null or empty.
        /// </summary>
        public static string GetProductIdentify(EnumProductID appID)
        {
            InitProductInfo();
            var identify = productIdIdentifyMap[(int)appID];
            if (string.IsNullOrEmpty(identify))
            {
                throw new Exception("Invalid app id.");
            }

            return identify;
        }

        /// <summary>
        /// Lists identifies in the map's enumeration order; GetAllProductIDs walks the same map, so
        /// the two arrays come from the same entries.
        /// </summary>
        public static string[] GetAllProductIdentifies()
        {
            InitProductInfo();
            List<string> retList = new List<string>();
            foreach (var val in productIdIdentifyMap)
            {
                retList.Add(val.Value);
            }
            return retList.ToArray();
        }

        public static EnumProductID[] GetAllProductIDs()
        {
            InitProductInfo();
            List<EnumProductID> retList = new List<EnumProductID>();
            foreach (var val in productIdIdentifyMap)
            {
                retList.Add((EnumProductID)val.Key);
            }
            return retList.ToArray();
        }

        /// <summary>
        /// Searches all entries with case-sensitive ordinal string equality and returns the first
        /// match, or NONE when no product has that identify.
        /// </summary>
        public static EnumProductID GetProductID(string appIdentify)
        {
            InitProductInfo();
            foreach (var val in productIdIdentifyMap)
            {
                if (val.Value == appIdentify)
                {
                    return (EnumProductID)val.Key;
                }
            }
            return EnumProductID.NONE;
        }

        /// <summary>
        /// Picks the product's entry for langName, falling back to its "en" entry, and fills that
        /// entry's empty link fields from "en". It returns null when the id is unknown or has no
        /// entries. The result is the cached instance, so filled fields, any store URL override and
        /// ID/Identify persist for later calls and for other codes sharing the same instance.
        /// </summary>
        private static CommProductInfo GetProductInfo(EnumProductID appID, string langName, bool isAdsGg = false)
        {
            InitProductInfo();
            CommProductInfo commProductInfo = null;
            CommProductInfo commProductInfoEn = null;
            string appIDKey = ((int)appID).ToString();
            Dictionary<string, CommProductInfo> dic = null;
            if (commProductDetailInfosDic.ContainsKey(appIDKey))
            {
                dic = commProductDetailInfosDic[appIDKey];
            }
            if (dic != null && dic.Count > 0)
            {
                try
                {
                    // The indexer throws when there is no "en" entry; that leaves
                    // commProductInfoEn null, and every English fallback below is skipped.
                    commProductInfoEn = dic["en"];
                }
                catch { }

                // If langName's code has no entry, the English entry itself is returned.
                string langCode = LangHelper.GetLangCode(langName);
                if (dic.ContainsKey(langCode))
                {
                    commProductInfo = dic[langCode];
                }
                else
                {
                    commProductInfo = commProductInfoEn;//default en
                }
            }

            //set all the fields to en if not in the different language
            if (commProductInfo != null)
            {
                // Without an English entry, only the name-based defaults and the FAQ fallback
                // further down apply.
                if (commProductInfoEn != null)
                {
                    if (string.IsNullOrEmpty(commProductInfo.ProductUrl))
                    {
                        commProductInfo.ProductUrl = commProductInfoEn.ProductUrl;
                    }
                    // When isAdsGg is set, GetStoreUrl replaces the store URL with a per-language
                    // store page, or returns the current value when no case matches; the next
                    // check then fills an empty result from English.
                    if (isAdsGg)
                    {
                        commProductInfo.StoreUrl = GetStoreUrl(langName, appIDKey, commProductInfo.StoreUrl);
                    }
                    if (string.IsNullOrEmpty(commProductInfo.StoreUrl))
                    {
                        commProductInfo.StoreUrl = commProductInfoEn.StoreUrl;
                    }

                    if (string.IsNullOrEmpty(commProductInfo.ForumUrl))
                    {
                        commProductInfo.ForumUrl = commProductInfoEn.ForumUrl;
                    }

                    if (string.IsNullOrEmpty(commProductInfo.FAQUrl))
                    {
                        commProductInfo.FAQUrl = commProductInfoEn.FAQUrl;
                    }

                    if (string.IsNullOrEmpty(commProductInfo.VideoGuideUrl))
                    {
                        commProductInfo.VideoGuideUrl = commProductInfoEn.VideoGuideUrl;
                    }

                    if (string.IsNullOrEmpty(commProductInfo.UserGuideUrl))
                    {
                        commProductInfo.UserGuideUrl = commProductInfoEn.UserGuideUrl;
                    }
                }
                if (appID.ToString().Contains("VelreDex"))
                {
                    if (string.IsNullOrEmpty(commProductInfo.CopyRight))
                    {
                        commProductInfo.CopyRight = "Copyright © 2015-2019 VelreDex. All Rights Reserved";
                    }
                    if (string.IsNullOrEmpty(commProductInfo.HomeUrl))
                    {
                        commProductInfo.HomeUrl = "https://velredex.example";
                    }
                }

                // Applies whether or not English exists: an entry with no FAQ link and support URL
                // S ends with FAQUrl = S.
                if (string.IsNullOrEmpty(commProductInfo.FAQUrl))
                {
                    commProductInfo.FAQUrl = commProductInfo.SupportUrl;
                }
            }

            //from ProductInfoJson.CommProducts.json
            if (commProductInfo != null)
            {
                // ID is the numeric id string; GetProductIdentify throws when the identify is
                // empty.
                commProductInfo.ID = appIDKey;
                commProductInfo.Identify= GetProductIdentify(appID);
            }
            return commProductInfo;
        }

        public static CommProductInfo GetProductInfo(EnumProductID appID, string langName, string appType)
        {
            // Looks up a special edition, first by type plus language code, then by type alone.
            // When one is found, its empty fields are filled from the regular product info for the
            // same language, and the cached special entry is returned. If nothing matches or any
            // exception occurs, the lookup is repeated with "saas", and a "saas" miss ends in the
            // regular product info. Example: type "T" with code "fr" tries "T-fr", then "T", then
            // "saas-fr", then "saas", then the regular entry.
            try
            {
                InitSpecialProductInfo();
                var appIDString = appID.ToString();
                if (specailProductDetailInfosDic.ContainsKey(appIDString))
                {
                    CommProductInfo commProductInfo = null;
                    string appKey = string.Format("{0}-{1}", appType, LangHelper.GetLangCode(langName));
                    if (specailProductDetailInfosDic[appIDString].ContainsKey(appKey))
                    {
                        commProductInfo = specailProductDetailInfosDic[appIDString][appKey];
                    }
                    else if (specailProductDetailInfosDic[appIDString].ContainsKey(appType))
                    {
                        commProductInfo = specailProductDetailInfosDic[appIDString][appType];
                    }
                    if (commProductInfo != null)
                    {
                        // The regular entry is resolved without the store override; its values are
                        // copied only into fields the special entry leaves empty.
                        var detailCommProductInfo = GetProductInfo(appID, langName, false);
                        if (detailCommProductInfo != null)
                        {
                            //set all the fields to en if not in the different language
                            if (string.IsNullOrEmpty(commProductInfo.CopyRight))
                            {
                                commProductInfo.CopyRight = detailCommProductInfo.CopyRight;
                            }
                            if (string.IsNullOrEmpty(commProductInfo.HomeUrl))
                            {
                                commProductInfo.HomeUrl = detailCommProductInfo.HomeUrl;
                            }
                            if (string.IsNullOrEmpty(commProductInfo.SupportUrl))
                            {
                                commProductInfo.SupportUrl = detailCommProductInfo.SupportUrl;
                            }
                            if (string.IsNullOrEmpty(commProductInfo.Name))
                            {
                                commProductInfo.Name = detailCommProductInfo.Name;
                            }
                            if (string.IsNullOrEmpty(commProductInfo.ProductUrl))
                            {
                                commProductInfo.ProductUrl = detailCommProductInfo.ProductUrl;
                            }
                            if (string.IsNullOrEmpty(commProductInfo.StoreUrl))
                            {
                                commProductInfo.StoreUrl = detailCommProductInfo.StoreUrl;
                            }
                            if (string.IsNullOrEmpty(commProductInfo.FAQUrl))
                            {
                                commProductInfo.FAQUrl = detailCommProductInfo.FAQUrl;
                            }
                            if (string.IsNullOrEmpty(commProductInfo.ForumUrl))
                            {
                                commProductInfo.ForumUrl = detailCommProductInfo.ForumUrl;
                            }

                            if (string.IsNullOrEmpty(commProductInfo.UserGuideUrl))
                            {
                                commProductInfo.UserGuideUrl = detailCommProductInfo.UserGuideUrl;
                            }

                            if (string.IsNullOrEmpty(commProductInfo.VideoGuideUrl))
                            {
                                commProductInfo.VideoGuideUrl = detailCommProductInfo.VideoGuideUrl;
                            }
                        }
                        if (commProductInfo != null)
                        {
                            commProductInfo.ID = appIDString;
                            commProductInfo.Identify = GetProductIdentify(appID);
                        }
                        return commProductInfo;
                    }
                }
            }
            catch (Exception e)
            {
            }

            // The "saas" check ends the recursion: a miss for any other type recurses once with
            // "saas", and a "saas" miss goes to the regular lookup.
            if (appType == "saas")
            {
                return GetProductInfo(appID, langName, false);
            }
            return GetProductInfo(appID, langName, "saas");
        }

        /// <summary>
        /// Returns the raw items list stored for the id, a List&lt;CommProductInfo&gt; or null,
        /// typed as object; an unknown id throws KeyNotFoundException.
        /// </summary>
        internal static object GetProductAllLocalizedInfo(EnumProductID appID)
        {
            InitProductInfo();
            return productIdItemsMap[(int)appID];
        }

        #endregion

        #region 公司信息相关

        /// <summary>
        /// Company-level getters read from the company table for langName's code, or from the
        /// "default" entry.
        /// </summary>
        public static string GetCopyright(string langName)
        {
            return (GetCommProductInfo(langName)).CopyRight;
        }

        public static string GetSupportUrl(string langName)
        {
            return (GetCommProductInfo(langName)).SupportUrl;
        }

        public static string GetHomePage(string langName)
        {
            return (GetCommProductInfo(langName)).HomeUrl;
        }

        /// <summary>
        /// Maps a numeric product id string and an exact, case-sensitive language name such as
        /// "French" or "Deutsch" to a store page. Ids "221" and "107" ignore the language. The
        /// other listed ids return normalUrl for languages they do not list: id "124" with "German"
        /// breaks out of the switch and returns normalUrl, as does any unlisted id.
        /// </summary>
        private static string GetStoreUrl(string langName,string appID, string normalUrl)
        {
            switch (appID)
            {
                case "166":
                    switch (langName)
                    {
                        case "French":
                            return "https://store.zenvitor.example/store/apowerrec-fr.html";

                        case "German":
                        case "Deutsch":
                            return "https://store.zenvitor.example/store/apowerrec-de.html";

                        case "Spanish":
                            return "https://store.zenvitor.example/store/apowerrec-es.html";

                        case "PortugueseBrazil":
                        case "Portuguese":
                            return "https://store.zenvitor.example/store/apowerrec-br.html";

                        // Both spellings are matched exactly as written.
                        case "Janpanese":
                        case "Japanese":
                            return "https://store.zenvitor.example/store/apowerrec-jp.html";

                        case "English":
                            return "https://store.zenvitor.example/store/apowerrec.html";
                    }
                    break;
                case "339":
                    switch (langName)
                    {
                        case "French":
                            return "https://store.zenvitor.example/store/apowerunlock-fr.html";

                        case "German":
                        case "Deutsch":
                            return "https://store.zenvitor.example/store/apowerunlock-de.html";

                        case "Spanish":
                            return "https://store.zenvitor.example/store/apowerunlock-es.html";

                        case "PortugueseBrazil":
                        case "Portuguese":
                            return "https://store.zenvitor.example/store/apowerunlock-br.html";

                        case "Janpanese":
                        case "Japanese":
                            return "https://store.zenvitor.example/store/apowerunlock-jp.html";

                        case "English":
                            return "https://store.zenvitor.example/store/apowerunlock.html";
                    }
                    break;
                case "17":
                    switch (langName)
                    {
                        case "French":
                            return "https://store.zenvitor.example/store/streaming-audio-recorder-fr.html";

                        case "German":
                        case "Deutsch":
                            return "https://store.zenvitor.example/store/streaming-audio-recorder-de.html";

                        case "Spanish":
                            return "https://store.zenvitor.example/store/streaming-audio-recorder-es.html";

                        case "PortugueseBrazil":
                        case "Portuguese":
                            return "https://store.zenvitor.example/store/streaming-audio-recorder-br.html";

                        case "Janpanese":
                        case "Japanese":
                            return "https://store.zenvitor.example/store/streaming-audio-recorder-jp.html";

                        case "English":
                            return "https://store.zenvitor.example/store/streaming-audio-recorder.html";
                    }
                    break;
                case "221":
                    return "https://store.zenvitor.example/store/bee-cut.html";

                case "107":
                    return "https://store.zenvitor.example/store/video-editor.html";

                case "113":
                    switch (langName)
                    {
                        case "French":
                            return "https://store.zenvitor.example/store/apowermirror-fr.html";

                        case "German":
                        case "Deutsch":
                            return "https://store.zenvitor.example/store/apowermirror-de.html";

                        case "Spanish":
                            return "https://store.zenvitor.example/store/apowermirror-es.html";

                        case "PortugueseBrazil":
                        case "Portuguese":
                            return "https://store.zenvitor.example/store/apowermirror-br.html";

                        case "Janpanese":
                        case "Japanese":
                            return "https://store.zenvitor.example/store/apowermirror-jp.html";

                        case "English":
                            return "https://store.zenvitor.example/store/apowermirror.html";
                    }
                    break;
                case "124":
                    switch (langName)
                    {
                        case "French":
                            return "https://store.zenvitor.example/store/apowerpdf-fr.html";

                        case "PortugueseBrazil":
                        case "Portuguese":
                            return "https://store.zenvitor.example/store/apowerpdf-br.html";

                        case "Janpanese":
                        case "Japanese":
                            return "https://store.zenvitor.example/store/apowerpdf-jp.html";

                        case "English":
                            return "https://store.zenvitor.example/store/apowerpdf.html";
                    }
                    break;
                case "361":
                    switch (langName)
                    {
                        case "French":
                            return "https://store.zenvitor.example/store/background-eraser-fr.html";

                        case "German":
                        case "Deutsch":
                            return "https://store.zenvitor.example/store/background-eraser-de.html";

                        case "Spanish":
                            return "https://store.zenvitor.example/store/background-eraser-es.html";

                        case "PortugueseBrazil":
                        case "Portuguese":
                            return "https://store.zenvitor.example/store/background-eraser-br.html";

                        case "Janpanese":
                        case "Japanese":
                            return "https://store.zenvitor.example/store/background-eraser-jp.html";

                        case "English":
                            return "https://store.zenvitor.example/store/background-eraser.html";
                    }
                    break;
                // This id has only Japanese and English pages; every other language returns
                // normalUrl.
                case "168":
                    switch (langName)
                    {
                        case "Janpanese":
                        case "Japanese":
                            return "https://store.zenvitor.example/store/apowermanager-jp.html";

                        case "English":
                            return "https://store.zenvitor.example/store/apowermanager.html";
                    }
                    break;
            }

            return normalUrl;
        }
        #endregion
    }
}
