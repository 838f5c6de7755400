/*
 * Requests upload storage authorization by posting the serialised request to the
 * authorizations/oss URL and parsing the reply into a Response. The URL is built once, when the
 * class is first used, by joining ServicesConfig.UseEndPoint and "authorizations/oss" with no
 * separator, so the endpoint value must end with its own slash. Replies that carry a body are
 * parsed whatever their status.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Helper;
using Zenvitor.CommUtilities.Services.Http;
using Zenvitor.CommUtilities.Services.RecCloud.Helpers;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Newtonsoft.Json;
using System;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    internal class GartarenOssServer
    {
        //通过oss upload upload hostor file

        internal static string OssUrl = $"https://{ServicesConfig.UseEndPoint}authorizations/oss";
 

        /// <summary>
        /// before uploadhistory file, get oss authorizations
        /// </summary>
        /// <param name="apiToken"></param>
        /// <param name="request"></param>
        /// <returns></returns>

        internal static async Task<Response> GetOssAuthorization(string apiToken, GartarenOssAuthorizationsRequest request)
        {
            var url = OssUrl;
            // Serialised outside the try, so an exception from ToJson reaches the caller without
            // the wrapping below.
            var postData = request.ToJson();
            try
            {
                // Authenticates with the API-key header helper, not the service header used by
                // RecCloudOssServer.
                using (HttpResult res = await HttpHelper.JsonPost(url, postData, HttpHeaderHelper.CreatServiceHeaderWithApiKey(apiToken)))
                {
                    res.PrintExcetption(true, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name);
                    if (res.Status == System.Net.HttpStatusCode.OK)
                    {
                        return JsonConvert.DeserializeObject<Response>(res.Html);
                    }
                    else if(!string.IsNullOrEmpty(res.Html))
                    {
                        // Non-OK replies with a body are parsed too, so callers receive the
                        // server's error payload and must check its fields.
                        return JsonConvert.DeserializeObject<Response>(res.Html);
                    }
                    else if (res.Exception != null)
                    {
                        // This plain Exception is not a WebException, so the general catch below
                        // wraps it a second time.
                        throw new Exception("Server error.",res.Exception);
                    }
                    else
                    {
                        // Caught by the WebException handler and rethrown as "GetOssAuthorization
                        // error." with this as the inner exception.
                        throw new System.Net.WebException("Unkown error.");
                    }
                }
            }
            catch (System.Net.WebException ex)
            {
                throw new System.Net.WebException("GetOssAuthorization error.", ex);
            }
            catch (Exception ex)
            {
                // Unlike the other servers, this method never returns null; every failure throws.
                throw new Exception("Server error.",ex);

            }
        }
    }
}
