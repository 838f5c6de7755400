using System;
using System.IO;
using System.Net;
using System.Text;

namespace Zenvitor.CommUtilities.Services.Http
{
    /// <summary>
    /// Outcome of one HttpHelper request. Status is 0 when no response came; Html reads the body
    /// (UTF-8) on first use, so read either Html or Stream.
    /// </summary>
    public class HttpResult : IDisposable
    {
        private string html;

        public HttpStatusCode Status { get; internal set; }

        public int StatusCode => (int)Status;

        public Exception Exception { get; internal set; }

        public Stream Stream { get; internal set; }

        public HttpWebResponse HttpWebResponse { get; internal set; }

        public string Html
        {
            get
            {
                if (html == null && Stream != null)
                    using (var reader = new StreamReader(Stream, Encoding.UTF8))
                        html = reader.ReadToEnd();
                return html;
            }
        }

        public void Dispose()
        {
            HttpWebResponse?.Close();
        }
    }
}
