/*
 * Builds the headers MediaServer requests send: a bearer authorization from the caller's token and
 * the X-API-KEY value that InitConfig stores.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities.Services.Media
{
    public class HttpHeaderHelper
    {
        public static HttpHeaders CreatServiceHeader(string apiToken)
        {
            var headers = new HttpHeaders();
            headers.SetBearAuthorization(apiToken);
            headers.Add("X-API-KEY", ServicesConfig.ApiKey);
            return headers;
        }
    }
}
