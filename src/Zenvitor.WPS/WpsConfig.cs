/*
 * Describes the JSON file that sets which membership badge, texts and buttons are shown for each
 * SKU, reads it from a static path, and supplies a built-in fallback. WPS.Init sets WpsConfigPath
 * and calls GetWpsConfig once; WPS then matches SkuList entries against the native merchandise
 * list and falls back first to SkuConfig.Default and then to WpsConfig.Default.
 */
using System;
using System.IO;
using log4net;
using Newtonsoft.Json;
using Zenvitor.CommUtilities;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;

namespace Zenvitor.WPS
{
    public class WpsConfig
    {
       
        /// <summary>
        /// Set by WPS.Init just before GetWpsConfig reads it; an empty string means no file.
        /// </summary>
        public static string WpsConfigPath;
        /// <summary>
        /// The logger is named after WPS, so these errors appear under the same logger as the WPS
        /// class.
        /// </summary>
        private static ILog log=LogManager.GetLogger(typeof(WPS));

        /// <summary>
        /// Reads the "skushow" section of the JSON file at WpsConfigPath. An empty path, a missing
        /// file or unreadable JSON gives null, and the built-in Default is used instead.
        /// </summary>
        public static SkuConfig GetWpsConfig()
        {
            if (string.IsNullOrEmpty(WpsConfigPath) || !File.Exists(WpsConfigPath))
            {
                return null;
            }
            try
            {
                // The null-conditional turns a file whose JSON is the literal null into a null
                // result instead of an exception.
                return JsonConvert.DeserializeObject<DataConfig>(File.ReadAllText(WpsConfigPath))?.SkuShow;
            }
            catch (Exception e)
            {
                log.Error("GetWpsConfig:" + e);
                return null;
            }
        }

        /// <summary>
        /// Each read returns a new instance, so a caller changing the returned object does not
        /// affect later reads.
        /// </summary>
        public static SkuInfo Default {
            get
            {
                return new SkuInfo() {
                    BadgeVisible = true,
                    Badge = new BadgeInfo()
                    {
                        Icon = "badge_pro_gary.svg",
                        HoverIcon = "badge_pro_hover.svg",
                        ClickIcon = "badge_pro_gary.svg",
                        Name="开通会员"
                    },
                    ExplainText = "超级会员Pro尊享80+项功能特权+海量资源模板！",
                    GuideText = "开会员，享特权，免广告",
                    ButtonUpgrateVipText = "开通会员",
                    TitleUpgrateVipVisible = true,
                    TitleUpgrateVipText = "开通会员"

                };
            }
        }
    }

    /// <summary>
    /// JSON root object; only the "skushow" section is read.
    /// </summary>
    public class DataConfig
    {
        [DataMember(Name = "skushow")]
        public SkuConfig SkuShow { get; set; }
    }
    public class SkuConfig
    {
        /// <summary>
        /// Order matters: WPS takes the first entry whose Sku matches.
        /// </summary>
        [DataMember(Name = "skulist")]
        public SkuInfo[] SkuList { get; set; }
        /// <summary>
        /// Used when no SkuList entry matches the merchandise list.
        /// </summary>
        [DataMember(Name = "default")]

        public SkuInfo Default { get; set; }
    }

    public class SkuInfo
    {
        /// <summary>
        /// Compared by exact, case-sensitive string equality with the sku strings from the native
        /// merchandise list.
        /// </summary>
        [DataMember(Name = "sku")]
        public string Sku { get; set; } = "";
        [DataMember(Name = "badgeVisible")]
        public bool BadgeVisible { get; set; }

        [DataMember(Name = "badge")]
        public  BadgeInfo Badge { get; set; }

        [DataMember(Name = "explainText")]
        public string ExplainText { get; set; } = "";

        [DataMember(Name = "guideText")]
        public string GuideText { get; set; } = "";

        [DataMember(Name = "buttonUpgrateVipText")]
        public string ButtonUpgrateVipText { get; set; } = "";

        [DataMember(Name = "titleUpgrateVipVisible")]
        public bool TitleUpgrateVipVisible { get; set; }

        [DataMember(Name = "titleUpgrateVipText")]
        public string TitleUpgrateVipText { get; set; } = "";
    }

    public class BadgeInfo
    {
        [DataMember(Name = "name")]
        public string Name { get; set; } = "";
        [DataMember(Name = "icon")]
        public string Icon { get; set; } = "";
        [DataMember(Name = "hoverIcon")]
        public string HoverIcon { get; set; } = "";
        [DataMember(Name = "clickIcon")]
        public string ClickIcon { get; set; } = "";
    }
}
