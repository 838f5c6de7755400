/*
 * Builds the request headers the service calls send: a bearer token plus a fixed Referer, with the
 * second variant also adding the shared API key from ServicesConfig.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    internal class HttpHeaderHelper
    {
        public static HttpHeaders CreatServiceHeader(string apiToken)
        {
            HttpHeaders header = new HttpHeaders();
            header.SetBearAuthorization(apiToken);
            header.Referer = "http://win.native";
            return header;
        }
        public static HttpHeaders CreatServiceHeaderWithApiKey(string apiToken)
        {
            HttpHeaders header = new HttpHeaders();
            header.SetBearAuthorization(apiToken);
            header.Referer = "http://win.native";
            // Reads ServicesConfig.ApiKey at call time, so the header carries whatever key is
            // configured when it is built.
            header.Add("X-API-KEY", ServicesConfig.ApiKey);
            return header;
        }
    }
}
