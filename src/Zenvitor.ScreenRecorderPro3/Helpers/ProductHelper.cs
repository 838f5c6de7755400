/*
 * Looks up a product's display name or URL for the current application language, logging failures
 * and returning an empty string instead of throwing.
 */
using log4net;
using Zenvitor.CommUtilities.Native.Common;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    public static class ProductHelper
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(ProductHelper));
        public static string GetProductName(enumProductID poductID)
        {
            try
            {
                // Uses AppSettings.Language at call time, so the name follows the language in
                // effect when this is called.
                return App.GetProductInfo((int)poductID, AppSettings.Language).Name;
            }
            catch (System.Exception ex)
            {
                log.ErrorFormat("Error in get product name: {0}, {1}.", poductID.ToString(), ex.Message);
            }
            // Reached only after a logged exception, so callers cannot tell a failed lookup from
            // an empty name.
            return "";
        }

        public static string GetProductUrl(enumProductID poductID)
        {
            try
            {
                return App.GetProductInfo((int)poductID, AppSettings.Language).ProductUrl;
            }
            catch (System.Exception ex)
            {
                log.ErrorFormat("Error in get product url: {0}, {1}.", poductID.ToString(), ex.Message);
            }
            // Same fallback as the name lookup: any exception becomes an empty string.
            return "";
        }
    }
}
