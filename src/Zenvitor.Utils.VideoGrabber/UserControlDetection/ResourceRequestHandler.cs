using Zenvitor.Utils.VideoGrabber.Global;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;
using Zenvitor.Utils.VideoGrabber.Utilities;
using CefSharp;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoGrabber.UserControlDetection
{
    /// <summary>
    /// Implements <see cref="IResourceRequestHandler"/>
    /// 处理即将加载的资源请求
    /// including fetch, xhr, script, css, image, image_srcset, font, font_face, stream, point, ping, video, audio, favicon, frame, object, move, other
    /// </summary>
    internal class ResourceRequestHandler : IResourceRequestHandler
    {
        /// <summary>
        /// Keys are scheme plus authority with no trailing slash, which is exactly the form
        /// produced by the lookup in OnBeforeResourceLoad.
        /// </summary>
        private static readonly IDictionary<string, string> InterUserAgent;

        public EventHandler<DataEventArgs<Tuple<object, string, NameValueCollection, NameValueCollection>>> Producer { get; set; }

        static ResourceRequestHandler()
        {
            // Runs once at type initialisation, so CommonName and Version are read a single time.
            // Later changes to those settings are not picked up by this handler.
            InterUserAgent = new Dictionary<string, string>
            {
                ["http://client.vendor.example"] = string.Format("{0} {1}", CallbackService.AppGet<string>("CommonName"), CallbackService.AppGet<string>("Version")),
                ["https://client.vendor.example"] = string.Format("{0} {1}", CallbackService.AppGet<string>("CommonName"), CallbackService.AppGet<string>("Version")),
            };
        }

        /// <summary>
        /// Called on the IO thread before a resource request is loaded. To optionally filter cookies for the resource return
        /// a <see cref="ICookieAccessFilter" /> otherwise null. The <see cref="IWebBrowser" /> methods
        /// will be called on the UI thread, the <see cref="IBrowser" /> methods will be called on the
        /// CEF IO thread.
        /// </summary>
        /// <param name="chromiumWebBrowser">the ChromiumWebBrowser control</param>
        /// <param name="browser">an instance of IBrowser</param>
        /// <param name="frame">an instance of IFrame</param>
        /// <param name="request">an instance of IRequest</param>
        /// <returns>
        /// Return an instance of <see cref="ICookieAccessFilter" /> to allow the
        /// retrieval and or storage of cookies or <see langword="null" /> to remove all access.
        /// </returns>
        public ICookieAccessFilter GetCookieAccessFilter(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request)
        {
            // Returning null means no cookie filter is installed for this request.
            return null;
        }

        /// <summary>
        /// Called on the CEF IO thread before a resource is loaded. To allow the resource to load normally return null or a <see cref="IResourceHandler" />.
        /// To specify data for the resource return a <see cref="CefSharp.ResourceHandler" /> or your custom implementation.
        /// To allow the resource to load normally return null or a <see cref="CefSharp.ResourceHandler" />. The
        /// <see cref="IWebBrowser" /> methods will be called on the UI thread, the <see cref="IBrowser" /> methods will be called on the
        /// CEF IO thread.
        /// </summary>
        /// <param name="chromiumWebBrowser">the ChromiumWebBrowser control</param>
        /// <param name="browser">an instance of IBrowser</param>
        /// <param name="frame">an instance of IFrame</param>
        /// <param name="request">an instance of IRequest</param>
        /// <returns>to allow the resource to load normally return null</returns>
        public IResourceHandler GetResourceHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request)
        {
            // Returning null lets every resource load from the network as usual.
            return null;
        }

        /// <summary>
        /// Called on the CEF IO thread to optionally filter resource response content.
        /// Called on the CEF IO thread to optionally apply resource filtering to a
        /// buffered version of the response content on the fly as it streams from the
        /// network.
        /// </summary>
        /// <param name="chromiumWebBrowser">the ChromiumWebBrowser control</param>
        /// <param name="browser">an instance of IBrowser</param>
        /// <param name="frame">an instance of IFrame</param>
        /// <param name="request">an instance of IRequest</param>
        /// <param name="response">an instance of IResponse</param>
        /// <returns>null, so the response content is not filtered.</returns>
        public IResponseFilter GetResourceResponseFilter(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response)
        {
            // Returning null leaves response content untouched.
            return null;
        }

        /// <summary>
        /// Called on the CEF IO thread before a resource request is loaded. The
        /// <see cref="IWebBrowser" /> methods will be called on the UI thread, the <see cref="IBrowser" /> methods will be called on the
        /// CEF IO thread.
        /// </summary>
        /// <param name="chromiumWebBrowser">the ChromiumWebBrowser control</param>
        /// <param name="browser">an instance of IBrowser</param>
        /// <param name="frame">an instance of IFrame</param>
        /// <param name="request">an instance of IRequest</param>
        /// <param name="callback">an instance of IRequestCallback - Callback interface used for asynchronous continuation of url requests.</param>
        /// <returns>ContinueAsync once the callback has been continued, otherwise Continue.</returns>
        public CefReturnValue OnBeforeResourceLoad(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IRequestCallback callback)
        {
            if (!string.IsNullOrWhiteSpace(request.Url))
            {
                var handled = false;
                try
                {
                    var url = new Uri(request.Url).ForceCanonical().GetLeftPart(UriPartial.Authority);

                    if (InterUserAgent.ContainsKey(url))
                    {
                        // The headers are copied, edited and then assigned back as a whole. This
                        // keeps all existing headers and replaces only User-Agent.
                        var headers = new NameValueCollection(request.Headers)
                        {
                            ["User-Agent"] = InterUserAgent[url],
                        };
                        // The new User-Agent only takes effect through this assignment back to the
                        // request.
                        request.Headers = headers;
                        handled = true;
                    }
                }
                catch { }

                // This covers both non-vendor hosts and URLs that threw while being parsed.
                if (!handled)
                {
                    var userAgent = CefConfigs.UserAgent;
                    // With an empty or whitespace configured User-Agent, the browser's own header
                    // is left unchanged.
                    if (!string.IsNullOrWhiteSpace(userAgent))
                    {
                        var headers = new NameValueCollection(request.Headers)
                        {
                            ["User-Agent"] = userAgent.Trim(),
                        };
                        request.Headers = headers;
                    }
                }
            }

            // When a usable callback exists, the request is continued through it and ContinueAsync
            // is returned. The using block disposes the callback right after Continue(true).
            if (callback != null && !callback.IsDisposed)
            {
                using (callback)
                {
                    callback.Continue(true);
                    return CefReturnValue.ContinueAsync;
                }
            }
            // This is reached only when no usable callback exists, so CEF continues synchronously.
            return CefReturnValue.Continue;
        }

        /// <summary>
        /// Called on the CEF UI thread to handle requests for URLs with an unknown protocol component.
        /// </summary>
        /// <param name="chromiumWebBrowser">the ChromiumWebBrowser control</param>
        /// <param name="browser">an instance of IBrowser</param>
        /// <param name="frame">an instance of IFrame</param>
        /// <param name="request">an instance of IRequest</param>
        /// <returns>false, so such requests are not handed to an OS protocol handler.</returns>
        public bool OnProtocolExecution(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request)
        {
            // Returning false means unknown-protocol links are never handed to an external OS
            // protocol handler.
            return false;
        }

        /// <summary>
        /// Called on the UI thread when a resource load is complete.
        /// </summary>
        /// <param name="chromiumWebBrowser">the ChromiumWebBrowser control</param>
        /// <param name="browser">an instance of IBrowser</param>
        /// <param name="frame">an instance of IFrame</param>
        /// <param name="request">an instance of IRequest</param>
        /// <param name="response">an instance of IResponse</param>
        /// <param name="status">the resource completion status (success, failed, canceled)</param>
        /// <param name="receivedContentLength">is the number of response bytes actually read.</param>
        public void OnResourceLoadComplete(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response, UrlRequestStatus status, long receivedContentLength)
        {
        }

        /// <summary>
        /// Called on the CEF IO thread when a resource load is redirected. The
        /// <see cref="IWebBrowser" /> methods will be called on the UI thread, the <see cref="IBrowser" /> methods will be called on the
        /// CEF IO thread.
        /// </summary>
        /// <param name="chromiumWebBrowser">the ChromiumWebBrowser control</param>
        /// <param name="browser">an instance of IBrowser</param>
        /// <param name="frame">an instance of IFrame</param>
        /// <param name="request">an instance of IRequest</param>
        /// <param name="response">an instance of IResponse</param>
        /// <param name="newUrl">to change the new url assign a new value to the ref parameter</param>
        public void OnResourceRedirect(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response, ref string newUrl)
        {
            return;
        }

        /// <summary>Called on the CEF IO thread when a resource response is received. 
        /// To allow the resource to load normally return false.
        /// The <see cref="IWebBrowser" /> methods will be called on the UI thread, the <see cref="IBrowser" /> methods will be called on the
        /// CEF IO thread.
        /// </summary>
        /// <param name="chromiumWebBrowser">the ChromiumWebBrowser control</param>
        /// <param name="browser">an instance of IBrowser</param>
        /// <param name="frame">an instance of IFrame</param>
        /// <param name="request">an instance of IRequest</param>
        /// <param name="response">an instance of IResponse</param>
        /// <returns>To allow the resource to load normally return false.</returns>
        public bool OnResourceResponse(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response)
        {
            try
            {
                // An invalid frame yields no URL, so the main frame URL is used as the page
                // address instead.
                var url = frame.IsValid ? frame.Url : null;
                if (string.IsNullOrWhiteSpace(url)) url = browser.MainFrame?.Url;
                if (!string.IsNullOrWhiteSpace(url))
                {
                    // This is a substring test on the whole page URL, so it also matches when the
                    // text appears in a path or query.
                    if (url.Contains("dai.google.com", StringComparison.OrdinalIgnoreCase))
                        return false;

                    var uri = new Uri(url).ForceCanonical();
                    var host = uri.Host;
                    // Host matching is by substring, so subdomains such as "m.youtube.com" match.
                    // So does any host that merely contains one of these names.
                    if (new[] { "youtube.com", "youtu.be", "vimeo.com", "ted.com", "tedcdn.com" }
                            .Any(s => host.Contains(s, StringComparison.OrdinalIgnoreCase)))
                        return false;
                }
            }
            catch { }

            try
            {
                // The referrer falls back in order: the request's referrer, then the frame URL,
                // then the request URL itself. It ends up empty only if all three are blank.
                var referrer = request.ReferrerUrl;
                if (string.IsNullOrWhiteSpace(referrer)) referrer = frame.Url;
                var url = request.Url;
                if (string.IsNullOrWhiteSpace(referrer)) referrer = url;

                var requestHeaders = new NameValueCollection(request.Headers);
                // An existing non-blank Referer header is never overwritten. Only a missing or
                // blank one is filled in.
                if (!string.IsNullOrWhiteSpace(referrer)
                    && string.IsNullOrWhiteSpace(requestHeaders["Referer"]))
                {
                    requestHeaders["Referer"] = referrer;
                }

                // A copy is made so that the consumer gets a collection independent of the CEF
                // response object.
                var responseHeaders = new NameValueCollection(response.Headers);
                // The Tag is passed on only when it is a string, otherwise as null. If the control
                // cannot be cast to Control, the catch below drops the report for this response.
                var dataSource = Tuple.Create(((Control)chromiumWebBrowser).Tag as string,
                    requestHeaders, responseHeaders);

                // The payload carries the grouped source tuple, the request URL, and the request
                // and response headers. The same header collections appear both inside the tuple
                // and on their own.
                Producer.Raise(chromiumWebBrowser, DataEventArgs.Create(Tuple.Create<object, string,
                    NameValueCollection, NameValueCollection>(dataSource, url, requestHeaders, responseHeaders)));
            }
            catch { }
            // This always returns false, so responses are never redirected or retried here.
            return false;
        }

        public void Dispose() { }
    }
}
