using System.Collections.Generic;
using System.Net;

namespace Zenvitor.CommUtilities.Services.Http
{
    /// <summary>
    /// Request headers; a header added with a null value is not sent.
    /// </summary>
    public class HttpHeaders
    {
        private readonly Dictionary<string, string> headers = new Dictionary<string, string>();

        public string Referer { get; set; }

        public void Add(string name, string value)
        {
            headers[name] = value;
        }

        public void SetBearAuthorization(string token)
        {
            Add("Authorization", "Bearer " + token);
        }

        internal void ApplyTo(HttpWebRequest request)
        {
            foreach (var header in headers)
                if (header.Value != null)
                    request.Headers[header.Key] = header.Value;
            if (Referer != null)
                request.Referer = Referer;
        }
    }
}
