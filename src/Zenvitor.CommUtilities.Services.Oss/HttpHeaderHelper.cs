/*
 * Builds the header set sent to the token service, with the API token as a bearer authorization
 * value.
 */
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities.Services.Oss
{
    ///headers创建帮助类
    internal class HttpHeaderHelper
    {
        public static HttpHeaders CreatServiceHeader(string apiToken)
        {
            HttpHeaders headers = new HttpHeaders();
            headers.SetBearAuthorization(apiToken);
            return headers;
        }

    }
}
