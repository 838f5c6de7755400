/*
 * Builds the web addresses the recorder opens for help, feedback, purchase, related products,
 * storage sites and AI tools. Most properties take a base address from App.ProductInfo or
 * ProductHelper and add a query carrying AppSettings.AppType and App.ShortVersion. Nothing is
 * cached, so each read reflects the current language, app type and build flags. The remaining
 * properties return fixed addresses, some chosen by language. GetSpecialLang is a separate helper
 * that swaps a language path segment for the English one.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.ScreenRecorderPro3.Helpers;
using System.Collections.Generic;
using System.Linq;
using Zenvitor.ScreenRecorderPro3.Models;
using Common = Zenvitor.CommUtilities.Native.Common;


namespace Zenvitor.ScreenRecorderPro3
{
    //官网链接
    internal static class Urls
    {
        /// <summary>
        /// Rewrites an address to its English path only when the current language, lowercased, is
        /// in SpecialLangs; any other language returns the input unchanged. The code from
        /// Lang.GetLangCode is matched with a slash on each side, so only a whole path segment is
        /// replaced and not the same letters inside a longer word. A url without that segment comes
        /// back unchanged.
        /// </summary>
        public static string GetSpecialLang(string url)
        {
            if (SpecialLangs.Contains(AppSettings.Language.ToLower()))
            {
                string langCode = Lang.GetLangCode(AppSettings.Language);
                url = url.Replace("/" + langCode + "/", "/en/");
            }

            return url;
        }

        /// <summary>
        /// 官网
        /// </summary>
        public static string HomePage
        {
            get { return App.ProductInfo.ProductUrl; }
        }

        /// <summary>
        /// 首页
        /// </summary>
        public static string HomeUrl
        {
            get { return App.ProductInfo.HomeUrl; }
        }

        /// <summary>
        /// 教程
        /// </summary>
        public static string Tutorial
        {
            get
            {
                string url = App.ProductInfo.FAQUrl;
                // With no app type, only the version is appended. Otherwise the app type comes
                // first and the #_8 fragment goes last. Example: FAQ url F, AppType "t" and
                // ShortVersion "3.0" give F?apptype=t&v=3.0#_8. The base must carry no query of
                // its own, because '?' is always added.
                if (string.IsNullOrEmpty(AppSettings.AppType))
                {
                    return string.Format("{0}?v={1}", url, App.ShortVersion);
                }
                else
                {
                    return string.Format("{0}?apptype={1}&v={2}#_8", url, AppSettings.AppType, App.ShortVersion);
                }
            }
        }

        /// <summary>
        /// 论坛
        /// </summary>
        public static string Forum
        {
            get
            {
                // Same query shape as Tutorial, but without the fragment.
                string url = App.ProductInfo.ForumUrl;
                if (string.IsNullOrEmpty(AppSettings.AppType))
                {
                    return string.Format("{0}?v={1}", url, App.ShortVersion);
                }
                else
                {
                    return string.Format("{0}?apptype={1}&v={2}", url, AppSettings.AppType, App.ShortVersion);
                }
            }
        }

        /// <summary>
        /// 提交反馈
        /// </summary>
        public static string Support
        {
            get
            {
                string url = App.ProductInfo.SupportUrl;
                // This check runs before the empty-string check, so AppType must not be null here.
                // Any app type containing "dratevan" gets the bare support link with no query.
                if (AppSettings.AppType.Contains("dratevan"))
                {
                    return url;
                }
                else if (string.IsNullOrEmpty(AppSettings.AppType))
                {
                    return string.Format("{0}?v={1}", url, App.ShortVersion);
                }
                else
                {
                    return string.Format("{0}?apptype={1}&v={2}", url, AppSettings.AppType, App.ShortVersion);
                }
            }
        }

        /// <summary>
        /// 购买
        /// </summary>
        public static string Purchase
        {
            get
            {
                // Order matters here. The dratevan, bing, IsEvviria and "ads" branches each return
                // early, and only the last match among them falls through to the store link. An
                // app type containing both "dratevan" and "bing" takes the dratevan branch.
                if (AppSettings.AppType.Contains("dratevan"))
                {
                    var url = App.ProductInfo.StoreUrl;
                    // Only the exact "dratevan-gg" type gets the linkid query. Other dratevan
                    // variants get the bare store link.
                    return AppSettings.AppType == "dratevan-gg" ? $"{url}?linkid=ad-sr-store" : url;
                }

                // This is a substring match, so any app type containing bing lands here. The query
                // still carries the full app type.
                if (AppSettings.AppType.Contains("bing"))
                {
                    const string prodUrl = "http://www.vendor-store.example/store/recorder.html";
                    const string prodUrlBrazil = "http://www.vendor-store.example/store/recorder-br.html";

                    string purchase;
                    // Both sides are upper-cased, so the comparison ignores letter case.
                    // Portuguese and PortugueseBrazil get the Brazil page, and every other
                    // language gets the default page.
                    if (AppSettings.Language.ToUpper() == "Portuguese".ToUpper() ||
                        AppSettings.Language.ToUpper() == "PortugueseBrazil".ToUpper())
                    {
                        purchase = prodUrlBrazil;
                        return string.Format("{0}?apptype={1}&v={2}", purchase, AppSettings.AppType, App.ShortVersion);
                    }

                    purchase = prodUrl;
                    return string.Format("{0}?apptype={1}&v={2}", purchase, AppSettings.AppType, App.ShortVersion);
                }

                // Reached only when the app type contains neither dratevan nor bing.
                // BehaviorStatistics supplies the whole address.
                if (App.IsEvviria)
                {
                    return BehaviorStatistics.GetEvviriaBuyParam();
                }

                // This is an exact comparison, unlike the substring checks above, so "ads-2" skips
                // it and gets the store link.
                if (AppSettings.AppType == "ads")
                {
                    const string url = "https://www.vendor-store.example/store/recorder.html";
                    return string.Format("{0}?apptype={1}&v={2}", url, AppSettings.AppType, App.ShortVersion);
                }

                var purchaseUrl = App.ProductInfo.StoreUrl;
                // Fallback store link with the same query rule as Forum. Example: an empty app
                // type and version "3.0" give S?v=3.0.
                if (string.IsNullOrEmpty(AppSettings.AppType))
                {
                    return string.Format("{0}?v={1}", purchaseUrl, App.ShortVersion);
                }

                return string.Format("{0}?apptype={1}&v={2}", purchaseUrl, AppSettings.AppType, App.ShortVersion);
            }
        }

        /// <summary>
        /// DormemexMirror
        /// </summary>
        public static string DormemexMirror
        {
            // These product links are looked up by product id through ProductHelper, and nothing
            // is added to them here.
            get { return ProductHelper.GetProductUrl(Common.enumProductID.DormemexMirror); }
        }

        /// <summary>
        /// DormemexEdit
        /// </summary>
        public static string DormemexEdit
        {
            get { return ProductHelper.GetProductUrl(Common.enumProductID.DormemexEdit); }
        }

        /// <summary>
        /// BeeCut
        /// </summary>
        public static string BeeCut
        {
            get { return ProductHelper.GetProductUrl(Common.enumProductID.BeeCut); }
        }

        /// <summary>
        /// 截图大师
        /// </summary>
        public static string ScreenCapturePro
        {
            get { return ProductHelper.GetProductUrl(Common.enumProductID.ScreenCapturePro); }
        }

        /// <summary>
        /// 商店url
        /// </summary>
        public static string ZenvitorStore
        {
            // Passes the current language on every read, so a language change shows on the next
            // access.
            get { return Common.ProductService.GetHomePage(AppSettings.Language); }
        }

        /// <summary>
        /// 屏幕录像大师热键设置帮助页
        /// </summary>
        public static string DormemexRecHotKeys
        {
            get
            {
                string url = App.ProductInfo.HomeUrl;
                // The slash is added only when it is missing, so there is exactly one between the
                // base and the path: "B" and "B/" both give
                // "B/faq/guide-to-apowerrec-hotkeys.html".
                if (!url.EndsWith("/"))
                {
                    url += "/";
                }

                return url += "faq/guide-to-apowerrec-hotkeys.html";
            }
        }

        /// <summary>
        /// 声音设备问题帮助页
        /// </summary>
        public static string FixAudioDeviceError
        {
            get
            {
                // Same slash handling as DormemexRecHotKeys.
                string url = App.ProductInfo.HomeUrl;
                if (!url.EndsWith("/"))
                {
                    url += "/";
                }

                return url += "faq/apowerrec-not-recording-solutions.html";
            }
        }

        /// <summary>
        /// 上传页面
        /// </summary>
        public static string ShowMoreUpload
        {
            // When ShowMoreWithSlash is empty, this yields only the relative path user/upload.
            get { return ShowMoreWithSlash + "user/upload"; }
        }

        /// <summary>
        /// 登录后页面
        /// </summary>
        public static string ShowMoreManage
        {
            // The account uid and api token are read at the time of each access and handed with
            // the user page address to CommProductInfo.GetUrlWithLoginInfo.
            get { return CommProductInfo.GetUrlWithLoginInfo(ShowMoreWithSlash + "user", Account.Uid, Account.ApiToken); }
        }

        /// <summary>
        /// DormemexRec会员购买页面
        /// </summary>
        public static string ShowMorePurchase
        {
            get
            {
                // Puts the apowerrec marker first in the query and the version last. Which branch
                // runs depends on whether the login helper already returned a query. Example with
                // version 3.0: "S/vip" becomes "S/vip?apowerrec&v=3.0", and "S/vip?a=1" becomes
                // "S/vip?apowerrec&a=1&v=3.0".
                string url = CommProductInfo.GetUrlWithLoginInfo(ShowMoreWithSlash + "vip", Account.Uid, Account.ApiToken);
                if (!url.Contains('?'))
                {
                    url += "?apowerrec&v=" + App.ShortVersion;
                }
                else
                {
                    url = url.Replace("?", "?apowerrec&");
                    url += "&v=" + App.ShortVersion;
                }

                return url;
            }
        }

        /// <summary>
        /// 带斜杠的showmore地址
        /// </summary>
        public static string ShowMoreWithSlash
        {
            get
            {
                string url = ProductHelper.GetProductUrl(Common.enumProductID.DormemexRecShowMore);
                // A null or empty lookup returns an empty string rather than "/", so callers
                // append their paths to nothing instead of to a root slash.
                if (string.IsNullOrEmpty(url))
                {
                    return "";
                }

                if (!url.EndsWith("/"))
                {
                    url += "/";
                }

                return url;
            }
        }

        /// <summary>
        /// 在线帮助
        /// </summary>
        public static string OnlineHelp
        {
            get
            {
                // Japanese, in any letter case, gets its own support page, and every other
                // language shares one.
                if (AppSettings.Language.ToUpper() == "Japanese".ToUpper())
                {
                    return "https://jp.partner-site.example/support.html";
                }

                return "https://www.partner-site.example/support/recorder/";
            }
        }

        /// <summary>
        /// 在线客服
        /// </summary>
        public static string OnlineService
        {
            get
            {
                // This and the following fixed links ignore both language and app type.
                return "http://r.vendor-links.example/3eo8";
            }
        }

        /// <summary>
        /// 热键内容讲解页面
        /// </summary>
        public static string DrateVanHotKeys
        {
            get
            {
                return "https://kb.partner-site.example/recorder/70003.html";
            }
        }

        /// <summary>
        /// facebook page
        /// </summary>
        public static string FaceBookPage
        {
            get
            {
                return "https://bit.ly/3iuhWSY";
            }
        }


        /// <summary>
        /// WhatApp Page
        /// </summary>
        public static string WhatAppPage
        {
            get
            {
                return "https://bit.ly/3AnDdDR";
            }
        }

        /// <summary>
        /// 倒计时为0解决办法
        /// </summary>
        public static string ErrorHelpPage
        {
            get
            {
                return "https://www.vendor-site.example/faq/countdown-solution.html";
            }
        }

        /// <summary>
        /// 官方微信
        /// </summary>
        public static string WeiChatPage
        {
            get
            {
                return "http://r.vendor-links.example/7f4b";
            }
        }

        /// <summary>
        /// 有奖问卷
        /// </summary>
        public static string QuestionnaireUrl
        {
            get
            {
                // The dratevan build is checked before the language, so it gets the support page
                // even in Simplified Chinese.
                if (App.IsDrateVan)
                {
                    return "https://www.partner-site.example/support/recorder/";
                }
                else if (AppSettings.Language.ToUpper() == "ChineseSimplified".ToUpper())
                {
                    return "https://ding.cjfx.cn/f/5qgmx7db";
                }

                return "https://forms.gle/yPxJQRi3covaw6Rz7";
            }
        }

        /// <summary>
        /// OneDriver地址
        /// </summary>
        public static string OneDriveUrl
        {
            // The storage and upload addresses below are constants with no query added.
            get { return "https://onedrive.live.com/"; }
        }

        /// <summary>
        /// 百度网盘地址
        /// </summary>
        public static string BaiduPanUrl
        {
            get { return "https://pan.baidu.com/"; }
        }

        /// <summary>
        /// 腾讯微云地址
        /// </summary>
        public static string TencentWeiyunUrl
        {
            get { return "https://www.weiyun.com/"; }
        }

        public static string AliyunDriveUrl
        {
            get { return "https://www.aliyundrive.com/sign/in"; }
        }

        public static string XiaohongshuUrl
        {
            get { return "https://creator.xiaohongshu.com/creator/post"; }
        }
        public static string YoutubeToUploadUrl
        {
            get { return "https://www.youtube.com/upload"; }
        }

        public static string FileLargeTutorial
        {
            get
            {
                // Only Simplified Chinese, matched without regard to case, gets the first address,
                // and any other language gets the second.
                if (AppSettings.Language.ToUpper() == "ChineseSimplified".ToUpper())
                {
                    return "https://cn.cloud-share.example/u/pth6nob";
                }
                return "https://www.cloud-share.example/u/z95chso";
            }
        }
        public static string StayTunedUrl
        {
            get
            {
                // Same language split as FileLargeTutorial.
                if(AppSettings.Language.ToUpper() == "ChineseSimplified".ToUpper())
                {
                    return "https://ding.cjfx.cn/f/6rinrbjl";
                }
                else
                {
                    return "https://forms.gle/uPZKnZhWj9FdYUak8";
                }
            }
        }
        public static string MoreScreenRecordUrl
        {
            get
            {
                // Looked up by product id, like the other product links.
                return ProductHelper.GetProductUrl(Common.enumProductID.MoreScreenRecordHome);
            }
        }
        /// <summary>
        /// Fixed short links, returned as they are for every language and build.
        /// </summary>
        public static string AiChatVideoUrl { get => "http://r.vendor-links.example/m8jc"; }
        public static string AisubtitlesUrl { get => "http://r.vendor-links.example/frfg"; }
        public static string AiChatGPTUrl { get => "http://r.vendor-links.example/nmc2"; }
        public static string AiChatDocUrl { get => "http://r.vendor-links.example/fyr9"; }
        public static string AiPicManageUrl { get => "http://r.vendor-links.example/4jb3"; }
        public static string AiGitmindUrl { get => "http://r.vendor-links.example/vvmh"; }

        /// <summary>
        /// Entries must stay lowercase, because GetSpecialLang lowercases the language before
        /// calling Contains. The list is a public mutable field, so a change to it takes effect on
        /// the next call.
        /// </summary>
        public static List<string> SpecialLangs = new List<string> { "korean", "indonesian", "slovenian", "greek", "russian", "arabic" ,"malay"};//这些语言要特殊处理
    }
}
