/*
 * Sends JSON HTTP requests and turns the response body into the shared Response model. HttpGet and
 * HttpPost block on HttpWebRequest and let network errors and error status codes surface as
 * exceptions. HttpGetAsync goes through HttpHelper and reports every failure as null.
 */
using System;
using System.Net;
using System.IO;
using System.Threading.Tasks;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services.Http;
using Zenvitor.CommUtilities.Services.Media;
using log4net;
using Newtonsoft.Json;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Extensions;
using Response = Zenvitor.CommUtilities.Native.Http.Response;

namespace Zenvitor.LightEditorPro.Helpers
{
    public class HttpRequestHelper
    {
        public static Response HttpGet(string url, string apiToken = "")
        {
            Response result = null;
            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(url);
            req.Method = "GET";
            req.Accept = "application/json";
            // A non-empty token is sent as a Bearer Authorization header; an empty token sends
            // none.
            if (apiToken != "")
            {
                req.Headers.Add("Authorization", "Bearer " + apiToken);
            }
            // GetResponse throws WebException for error status codes, so only successful bodies
            // reach the parser.
            var response = (HttpWebResponse)req.GetResponse();
            var streamResponse = response.GetResponseStream();
            using (var sr = new StreamReader(streamResponse))
            {
                var contenttype = response.Headers["Content-Type"];
                // The whole body is read as one string and parsed by JsonFromString.
                result = sr.ReadToEnd().JsonFromString<Response>();
            }

            streamResponse.Close();
            return result;
        }

        public static Response HttpPost(string url, string postData, string apiToken = "")
        {
            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(url);
            req.Method = "POST";
            req.Accept = "application/json";
            req.ContentType = "application/json";
            if (!string.IsNullOrEmpty(apiToken))
            {
                req.Headers.Add("Authorization", "Bearer " + apiToken);
            }

            // The request stream is opened only when there is a body, so an empty postData sends a
            // POST with no content.
            if (!string.IsNullOrEmpty(postData))
            {
                using (var sw = new StreamWriter(req.GetRequestStream()))
                {
                    sw.Write(postData);
                    sw.Flush();
                    sw.Close();
                }
            }


            Response result = null;
            using (var response = (HttpWebResponse)req.GetResponse())
            {
                if (response != null)
                {
                    var streamResponse = response.GetResponseStream();
                    using (var sr = new StreamReader(streamResponse))
                    {
                        var html = sr.ReadToEnd();
                        result = html.JsonFromString<Response>();
                    }
                }
            }

            return result;
        }
           
        internal static async Task<Response> HttpGetAsync(string url, string apiToken)
        {
            try
            {
                // The HttpHelper result is disposed after use; a non-OK status rethrows its stored
                // exception, which the catch below turns into null along with any other failure.
                using (var result = await HttpHelper.Get(url, HttpHeaderHelper.CreatServiceHeader(apiToken)))
                {
                    if (result.Status == HttpStatusCode.OK)
                    {
                        var response = JsonConvert.DeserializeObject<Response>(result.Html);
                        return response;
                    }
                    else
                    {
                        throw result.Exception;
                    }
                }
            }
            catch (Exception exception)
            {
                // Callers must treat null as a failed request, since the exception is dropped
                // without logging.
                return null;
            }
        }

    }
}
