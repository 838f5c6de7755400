/*
 * Posts the formatted file names as JSON to the token service URL with a bearer header, then
 * returns the parsed Response. A 200 reply, or any reply with a non-empty body, is parsed. An
 * empty body leads to the transport exception being wrapped and thrown, or to a WebException when
 * there is none.
 */
using Zenvitor.CommUtilities.Services.Http;
using System.Threading.Tasks;
using Newtonsoft.Json;
using System;
using Zenvitor.CommUtilities.Services.Helper;
using System.Net;

namespace Zenvitor.CommUtilities.Services.Oss.Models
{
    //获取Token
    internal class OssTokenServer
    {
        internal OssTokenServer() { }

        internal static async Task<Response> GetOssAuthorization(string apiToken, OssAuthorizationsRequest request, string ossUrl)
        {
            String apiAdress = ossUrl;

            string requestJson = JsonExtensions.ToJson(request);

            using (var result = await HttpHelper.JsonPost(apiAdress, requestJson, HttpHeaderHelper.CreatServiceHeader(apiToken), false))
            {
                if (result.Status == HttpStatusCode.OK)
                {
                    return JsonConvert.DeserializeObject<Response>(result.Html);
                }

                // A non-200 reply that has a body is still parsed. The caller then reads the
                // failure from response.status and message.
                if (!string.IsNullOrEmpty(result.Html))
                {
                    return JsonConvert.DeserializeObject<Response>(result.Html);
                }

                if (result.Exception != null)
                {
                    throw new Exception("GetOssAuthorization server error." + result.Exception.Message, result.Exception);
                }
                throw new WebException("Unkown error. Empty result with no Exception.");
            }


        }
    }
}
