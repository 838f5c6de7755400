/*
 * Looks up a product's display name or web address through the product service, in the app's
 * current language. Any lookup failure is logged and turned into an empty string, so callers never
 * see the exception.
 */
using Zenvitor.CommUtilities.Native;
using Common = Zenvitor.CommUtilities.Native.Common;

namespace Zenvitor.Utils.ScreenshotLight
{
    /// <summary>
    /// 产品辅助函数。
    /// </summary>
    internal static class ProductHelper
    {
        /// <summary>
        /// 获取产品名字。
        /// </summary>
        public static string GetProductName(Common.enumProductID poductID)
        {
            try
            {
                // The enum is cast to its integer value, which is what the service takes as the
                // product key.
                return Zenvitor.CommUtilities.Native.Common.ProductService.GetProductInfo((int)poductID, AppConfig.AppLanguage, "", "").Name;
            }
            catch (System.Exception ex)
            {
                Logger.ErrorFormat("Error in get product name: {0}, {1}.", poductID.ToString(), ex.Message);
            }
            // Reached only when the lookup threw, so callers must treat an empty name as
            // "unavailable".
            return "";
        }

        /// <summary>
        /// 获取产品网址。
        /// </summary>
        public static string GetProductUrl(Common.enumProductID poductID)
        {
            try
            {
                return Zenvitor.CommUtilities.Native.Common.ProductService.GetProductInfo((int)poductID, AppConfig.AppLanguage, "", "").ProductUrl;
            }
            catch (System.Exception ex)
            {
                // Only the exception message is logged, not its stack trace.
                Logger.ErrorFormat("Error in get product url: {0}, {1}.", poductID.ToString(), ex.Message);
            }
            return "";
        }
    }
}
