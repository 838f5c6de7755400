/*
 * Writes an HTTP call's outcome to the log under methodName. A null result gives one warning and
 * stops. A non-OK status logs the body as a warning and any exception as an error. An OK status
 * logs the body only when printSuccess is set.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities.Services.RecCloud.Helpers
{
    internal static class HttpResultEx
    {
        public static void PrintExcetption(this HttpResult httpResult, bool printSuccess, string methodName)
        {
            if (httpResult == null)
            {
                LogHelper.Log.w(methodName + ": response error: No Response. ");
                return;
            }
            // Only 200 counts as success here; a 204 with an empty body and no exception logs
            // nothing at all.
            if (httpResult.Status != System.Net.HttpStatusCode.OK)
            {
                if (!string.IsNullOrEmpty(httpResult.Html))
                {
                    LogHelper.Log.w(methodName + ":" + httpResult.StatusCode.ToString() + ":" + httpResult.Html);
                }

                if (httpResult.Exception != null)
                {
                    LogHelper.Log.e(methodName + ":" + httpResult.Exception.ToString());
                }
            }
            else
            {
                if (printSuccess)
                    LogHelper.Log.i(methodName + ":response: " + httpResult.Html);
            }
        }
    }
}
