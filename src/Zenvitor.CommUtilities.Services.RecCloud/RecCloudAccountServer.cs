/*
 * Fetches one user's account with a GET to the users endpoint with the id appended, using the
 * service header built from the API token, and parses an OK body into a Response. A WebException
 * propagates, wrapped with the method name; every other failure is logged and returns null.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;
using Zenvitor.CommUtilities.Services.RecCloud.Helpers;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Newtonsoft.Json;
using System;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    internal class RecCloudAccountServer
    {
        /// <summary>
        /// Built once when the class is first used; a slash is inserted between the endpoint and
        /// "users".
        /// </summary>
        internal static string AccountUrl = $"https://{RecCloudServiceConfig.RecCloudUseEndPoint}/users";

        internal static async Task<Response> GetUserAccount(string apiToken, string userId)
        {
            // The user id follows "/" in the path, e.g. id 42 gives ".../users/42".
            string url = AccountUrl + "/" + userId;
            try
            {
                LogHelper.Log.i("userid:" + userId);
                using (HttpResult res = await HttpHelper.Get(url, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    res.PrintExcetption(true, System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name);
                    if (res.Status == System.Net.HttpStatusCode.OK)
                    {
                        // Logs the full response body on success.
                        LogHelper.Log.i("response:" + res.Html);
                        return JsonConvert.DeserializeObject<Response>(res.Html);
                    }
                    else
                    {
                        LogHelper.Log.i("apitoken:" + (string.IsNullOrEmpty(apiToken) ? "empty" : "set"));
                        // A null res.Exception here makes throw raise NullReferenceException,
                        // which ends as a null return.
                        throw res.Exception;
                    }
                }
            }
            catch (System.Net.WebException ex)
            {
                // Catches any WebException, whether thrown by the awaited call or rethrown from
                // res.Exception.
                throw new System.Net.WebException("GetUserAccount", ex);
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                // Deserialisation errors also end here, so callers must check for null.
                return null;
            }
        }
    }
}
