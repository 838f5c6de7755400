/*
 * Looks up a product's name or URL by enumProductID through ProductService.GetProductInfo, using
 * AppSettings.Language and AppSettings.AppType. Whenever the lookup throws, it logs the ID and
 * error and returns an empty string.
 */
using Zenvitor.CommUtilities.Native.Common;
using log4net;
using System;

namespace Zenvitor.LightEditorPro.Helpers
{
    public static class ProductHelper
    {
        private static ILog log = LogManager.GetLogger(typeof(ProductHelper));

        public static string GetProductName(enumProductID poductID)
        {
            try
            {
                var productInfo = ProductService.GetProductInfo((int)poductID, AppSettings.Language, AppSettings.AppType);
                return productInfo.Name;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in get product name: {0}, {1}.", poductID.ToString(), ex.Message);
            }
            // Reached only after an exception; a null productInfo also ends here, since reading
            // Name throws inside the try.
            return "";
        }

        public static string GetProductUrl(enumProductID poductID)
        {
            try
            {
                var productInfo = ProductService.GetProductInfo((int)poductID, AppSettings.Language, AppSettings.AppType);
                return productInfo.ProductUrl;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in get product url: {0}, {1}.", poductID.ToString(), ex.Message);
            }
            return "";
        }
    }
}
