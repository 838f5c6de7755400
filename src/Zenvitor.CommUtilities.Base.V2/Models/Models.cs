/*
 * Data shapes for the product JSON resources that CommProduct reads: company info per language,
 * product lists with localized entries, and special-edition products whose entries nest further
 * language variants. Newtonsoft fills these through their setters, so a property missing from the
 * JSON keeps its initializer value.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace Zenvitor.CommUtilities.Base.V2.Models
{
    public class CommProductInfo
    {
        public string ID { get; set; }

        public string Identify { get; set; }

        /// <summary>
        /// An entry without "lang" keeps "en", so it is filed under English in the language maps.
        /// </summary>
        [JsonProperty("lang")]
        public string Lang { get; set; } = "en";

        [JsonProperty("name")]
        public string Name { get; set; } = string.Empty;

        /// <summary>
        /// These three defaults are non-empty, so CommProduct's fill-if-empty steps change them
        /// only when the JSON sets them to null or empty.
        /// </summary>
        public string HomeUrl { get; set; } = "https://www.zenvitor.example";

        public string SupportUrl { get; set; } = "https://www.zenvitor.example/support";

        public string CopyRight { get; set; } = "Copyright © 2020 Zenvitor Ltd. All Rights Reserved";

        public string Brand { get; set; } = "Zenvitor";

        [JsonProperty("product_url")]
        public string ProductUrl { get; set; } = "";

        [JsonProperty("faq_url")]
        public string FAQUrl { get; set; } = "";

        [JsonProperty("forum_url")]
        public string ForumUrl { get; set; } = "";

        [JsonProperty("guide_video")]
        public string VideoGuideUrl { get; set; } = "";

        [JsonProperty("guide_url")]
        public string UserGuideUrl { get; set; } = "";

        [JsonProperty("order_url")]
        public string StoreUrl { get; set; }

        /// <summary>
        /// Both "renew" and "order" take StoreUrl, which has no default and may be null.
        /// </summary>
        public Dictionary<string, string> ToDictionary() {
            return new Dictionary<string, string>
            {
                { "home", HomeUrl },
                { "support", SupportUrl },
                { "renew", StoreUrl },
                { "order", StoreUrl },
                { "faq",FAQUrl },
                { "forum", ForumUrl}
            };
        }
    }

    public class CommProductItem
    {
        public string lang { get; set; }
        public string copyright { get; set; }
        public string homepage { get; set; }
    }

    public class CommProductInfoModel
    {
        public List<CommProductItem> zenvitor { get; set; }
    }

    public class ProductsItem 
    {
        public int id { get; set; }
        public string identify { get; set; }
        public string brand { get; set; }
        public List<CommProductInfo> items { get; set; }
    }

    public class CommProductsModel
    {
        public List<ProductsItem> products { get; set; }
    }

    /// <summary>
    /// Adds an edition Type and nested per-language Items to the base fields.
    /// </summary>
    public class SpecialProductItem : CommProductInfo {

        [JsonProperty("type")]
        public string Type { get; set; }

        [JsonProperty("items")]
        public List<CommProductInfo> Items { get; set; }
    }

    public class SpecialProduct : ProductsItem {
        /// <summary>
        /// Hides the base items, so a SpecialProduct exposes SpecialProductItem entries that carry
        /// Type and nested Items.
        /// </summary>
        public new List<SpecialProductItem> items { get; set; }
    }

    public class CommSpecialProductInfoModel
    {
        public string url { get; set; }
        public List<SpecialProduct> products { get; set; }
    }
}
