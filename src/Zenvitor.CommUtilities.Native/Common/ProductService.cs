using Newtonsoft.Json;
using V2 = Zenvitor.CommUtilities.Base.V2;

namespace Zenvitor.CommUtilities.Native.Common
{
    /// <summary>
    /// Product ids of the catalogue. Video Editor Pro is 107 and BeeCut 221; the ids of the
    /// others are not known here.
    /// </summary>
    public enum enumProductID
    {
        NONE = 0,
        Edit,
        Android,
        ScreenCapturePro,
        DormemexMirror,
        DormemexEdit,
        DormemexRecShowMore,
        MoreScreenRecordHome,
        VEPNETLightEditorvPro,
        VIDEO_EDITOR_PRO = 107,
        BeeCut = 221,
    }

    /// <summary>
    /// A product of the catalogue in one language.
    /// </summary>
    public class Product : V2.Models.CommProductInfo
    {
        public int Id
        {
            get { return int.TryParse(ID, out int id) ? id : 0; }
        }
    }

    public static class ProductService
    {
        /// <summary>
        /// The product's names and pages in langName for the build appType; null for a product
        /// the catalogue lacks. The last argument is not used by the catalogue.
        /// </summary>
        public static Product GetProductInfo(int appID, string langName, string appType, string reserved = "")
        {
            V2.Models.CommProductInfo info = V2.Product.CommProduct.GetProductInfo((V2.Models.EnumProductID)appID, langName, appType);
            return info == null ? null : JsonConvert.DeserializeObject<Product>(JsonConvert.SerializeObject(info));
        }

        public static string GetHomePage(string langName)
        {
            return V2.Product.CommProduct.GetHomePage(langName);
        }
    }
}
