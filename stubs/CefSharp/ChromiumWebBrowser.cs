// Stand-in for CefSharp's WinForms browser control. It is no renderer: it draws nothing and runs
// no script. It loads a page the way a browser's network layer does, so that the handlers see
// every request and response: the page itself over HTTP (or the HTML handed to LoadHtml), then
// each resource the HTML names in a src or poster attribute; it reads the title and the icon
// links, keeps the back/forward history and raises the address, title, loading-state and
// frame-load events from its loading thread. When the environment variable ZENVITOR_SERVER is
// set, every request goes to that base address with its path and query kept (the handlers still
// see the page's own URL).
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using CefSharp.Internals;

namespace CefSharp.WinForms
{
    public class ChromiumWebBrowser : Control, IWebBrowser
    {
        private const string DefaultUserAgent = "Mozilla/5.0 (Windows NT 10.0; Win64; x64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/100.0 Safari/537.36";

        private static readonly HttpClient Client = new HttpClient();

        private readonly Browser browser;
        private readonly List<Tuple<string, string>> history = new List<Tuple<string, string>>();
        private int position = -1;
        private CancellationTokenSource loading = new CancellationTokenSource();

        public ChromiumWebBrowser(string address)
        {
            Address = address;
            browser = new Browser(this);
        }

        public string Address { get; private set; }
        public bool IsBrowserInitialized { get; private set; }
        public IDisplayHandler DisplayHandler { get; set; }
        public IDragHandler DragHandler { get; set; }
        public IKeyboardHandler KeyboardHandler { get; set; }
        public IContextMenuHandler MenuHandler { get; set; }
        public ILifeSpanHandler LifeSpanHandler { get; set; }
        public IRequestHandler RequestHandler { get; set; }
        public IDownloadHandler DownloadHandler { get; set; }
        public JavascriptObjectRepository JavascriptObjectRepository { get; } = new JavascriptObjectRepository();

        public event EventHandler<AddressChangedEventArgs> AddressChanged;
        public event EventHandler<TitleChangedEventArgs> TitleChanged;
        public event EventHandler<LoadingStateChangedEventArgs> LoadingStateChanged;
        public event EventHandler<FrameLoadEndEventArgs> FrameLoadEnd;

        public IBrowser GetBrowser() => browser;

        public void Load(string url) => Navigate(url, null, true);

        /// <summary>Shows html as if url had served it.</summary>
        public void LoadHtml(string html, string url) => Navigate(url, html, true);

        public void Reload()
        {
            lock (history)
                if (position >= 0)
                    Navigate(history[position].Item1, history[position].Item2, false);
        }

        public void Stop() => loading.Cancel();

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            IsBrowserInitialized = true;
            // The first address loads once the control exists, unless a page was loaded before.
            if (position < 0 && !string.IsNullOrWhiteSpace(Address))
                Load(Address);
        }

        protected override void Dispose(bool disposing)
        {
            loading.Cancel();
            base.Dispose(disposing);
        }

        private void GoTo(int offset)
        {
            lock (history)
            {
                var index = position + offset;
                if (index < 0 || index >= history.Count)
                    return;
                position = index;
                Navigate(history[index].Item1, history[index].Item2, false);
            }
        }

        private void Navigate(string url, string html, bool addToHistory)
        {
            bool canGoBack, canGoForward;
            CancellationToken token;
            lock (history)
            {
                if (addToHistory)
                {
                    history.RemoveRange(position + 1, history.Count - position - 1);
                    history.Add(Tuple.Create(url, html));
                    position = history.Count - 1;
                }
                canGoBack = position > 0;
                canGoForward = position < history.Count - 1;
                loading.Cancel();
                token = (loading = new CancellationTokenSource()).Token;
            }
            Address = url;
            browser.Frame.Url = url;
            Task.Run(() =>
            {
                AddressChanged?.Invoke(this, new AddressChangedEventArgs(url));
                LoadingStateChanged?.Invoke(this, new LoadingStateChangedEventArgs(canGoBack, canGoForward, true));
                var status = 200;
                try
                {
                    if (html == null)
                    {
                        var page = Fetch(url, null, true, token);
                        status = page?.Response.StatusCode ?? 0;
                        html = page?.Text ?? string.Empty;
                        page?.Dispose();
                    }
                    var title = Regex.Match(html, @"<title[^>]*>(.*?)</title>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                    // A navigation that another has replaced shows no title.
                    lock (history)
                        if (!token.IsCancellationRequested)
                            TitleChanged?.Invoke(this, new TitleChangedEventArgs(title.Success ? System.Net.WebUtility.HtmlDecode(title.Groups[1].Value.Trim()) : url));
                    var icons = Regex.Matches(html, @"<link\b(?=[^>]*\brel\s*=\s*[""'][^""']*icon)[^>]*\bhref\s*=\s*[""']([^""']+)", RegexOptions.IgnoreCase)
                        .Cast<Match>().Select(m => Resolve(url, m.Groups[1].Value)).Where(u => u != null).ToList();
                    if (icons.Count > 0)
                        DisplayHandler?.OnFaviconUrlChange(this, browser, icons);
                    foreach (Match match in Regex.Matches(html, @"\b(?:src|poster)\s*=\s*[""']([^""']+)", RegexOptions.IgnoreCase))
                    {
                        var resource = Resolve(url, match.Groups[1].Value);
                        if (token.IsCancellationRequested)
                            break;
                        if (resource != null)
                            Fetch(resource, url, false, token)?.Dispose();
                    }
                }
                catch (Exception)
                {
                    status = 0;
                }
                if (!token.IsCancellationRequested)
                    FrameLoadEnd?.Invoke(this, new FrameLoadEndEventArgs(browser.Frame, url, status));
                LoadingStateChanged?.Invoke(this, new LoadingStateChangedEventArgs(canGoBack, canGoForward, false));
            });
        }

        private static string Resolve(string pageUrl, string link)
        {
            try
            {
                var uri = new Uri(new Uri(pageUrl), System.Net.WebUtility.HtmlDecode(link));
                return uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps ? uri.AbsoluteUri : null;
            }
            catch (UriFormatException)
            {
                return null;
            }
        }

        /// <summary>
        /// One request through the handlers: OnBeforeResourceLoad may change its headers or cancel
        /// it; the response's headers go to OnResourceResponse. The main frame's text is read,
        /// other bodies are not. Null for a blank page, or when the request was cancelled or failed.
        /// </summary>
        private Fetched Fetch(string url, string referrer, bool isNavigation, CancellationToken token)
        {
            if (!url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) && !url.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }
            var request = new Request { Url = url, ReferrerUrl = referrer };
            request.Headers["User-Agent"] = DefaultUserAgent;
            var handler = RequestHandler?.GetResourceRequestHandler(this, browser, browser.Frame, request, isNavigation);
            if (handler != null)
            {
                var callback = new RequestCallback();
                var value = handler.OnBeforeResourceLoad(this, browser, browser.Frame, request, callback);
                if (value == CefReturnValue.Cancel || (value == CefReturnValue.ContinueAsync && callback.Allowed != true))
                    return null;
            }
            var server = Environment.GetEnvironmentVariable("ZENVITOR_SERVER");
            var target = string.IsNullOrEmpty(server) ? request.Url : server.TrimEnd('/') + new Uri(request.Url).PathAndQuery;
            var message = new HttpRequestMessage(HttpMethod.Get, target);
            foreach (string name in request.Headers)
                message.Headers.TryAddWithoutValidation(name, request.Headers[name]);
            if (!string.IsNullOrEmpty(referrer) && request.Headers["Referer"] == null)
                message.Headers.TryAddWithoutValidation("Referer", referrer);
            HttpResponseMessage reply;
            try
            {
                reply = Client.SendAsync(message, HttpCompletionOption.ResponseHeadersRead, token).Result;
            }
            catch (Exception)
            {
                handler?.OnResourceLoadComplete(this, browser, browser.Frame, request, null, UrlRequestStatus.Failed, 0);
                return null;
            }
            var response = new Response { StatusCode = (int)reply.StatusCode };
            foreach (var header in reply.Headers.Concat(reply.Content.Headers))
                response.Headers[header.Key] = string.Join(", ", header.Value);
            handler?.OnResourceResponse(this, browser, browser.Frame, request, response);
            var fetched = new Fetched { Response = response, Reply = reply };
            var disposition = reply.Content.Headers.ContentDisposition;
            if (isNavigation && disposition != null && string.Equals(disposition.DispositionType, "attachment", StringComparison.OrdinalIgnoreCase))
            {
                DownloadHandler?.OnBeforeDownload(this, browser, new DownloadItem
                {
                    Url = url,
                    MimeType = reply.Content.Headers.ContentType?.MediaType,
                    SuggestedFileName = (disposition.FileNameStar ?? disposition.FileName)?.Trim('"'),
                    TotalBytes = reply.Content.Headers.ContentLength ?? -1,
                });
                fetched.Text = string.Empty;
            }
            else if (isNavigation && Regex.IsMatch(reply.Content.Headers.ContentType?.MediaType ?? "text/html", "^text/|html|xml|json"))
            {
                fetched.Text = reply.Content.ReadAsStringAsync().Result;
            }
            handler?.OnResourceLoadComplete(this, browser, browser.Frame, request, response, UrlRequestStatus.Success, fetched.Text?.Length ?? 0);
            return fetched;
        }

        private class Fetched : IDisposable
        {
            public Response Response;
            public HttpResponseMessage Reply;
            public string Text;

            public void Dispose() => Reply.Dispose();
        }

        private class Request : IRequest
        {
            public string Url { get; set; }
            public string ReferrerUrl { get; set; }
            public NameValueCollection Headers { get; set; } = new NameValueCollection();
        }

        private class Response : IResponse
        {
            public int StatusCode { get; set; }
            public NameValueCollection Headers { get; } = new NameValueCollection();
        }

        private class RequestCallback : IRequestCallback
        {
            public bool? Allowed;
            public bool IsDisposed { get; private set; }
            public void Continue(bool allow) => Allowed = allow;
            public void Dispose() => IsDisposed = true;
        }

        private class Frame : IFrame
        {
            public bool IsValid => true;
            public string Url { get; set; }

            /// <summary>No script engine here: the script is not run.</summary>
            public void ExecuteJavaScriptAsync(string code, string scriptUrl = "about:blank", int startLine = 1) { }
        }

        private class Browser : IBrowser
        {
            private readonly ChromiumWebBrowser owner;

            public Browser(ChromiumWebBrowser owner) { this.owner = owner; }

            public Frame Frame { get; } = new Frame();
            public IFrame MainFrame => Frame;
            public void GoBack() => owner.GoTo(-1);
            public void GoForward() => owner.GoTo(1);
        }
    }
}
