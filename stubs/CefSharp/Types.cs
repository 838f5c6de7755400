// Stand-in for CefSharp's interfaces, enums and event arguments: the members that 009's handlers
// implement and call, as its callers use them. The renderer in ChromiumWebBrowser.cs calls them.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;

namespace CefSharp
{
    public interface IWebBrowser : IDisposable { }

    public interface IBrowser
    {
        IFrame MainFrame { get; }
        void GoBack();
        void GoForward();
    }

    public interface IFrame
    {
        bool IsValid { get; }
        string Url { get; }
        void ExecuteJavaScriptAsync(string code, string scriptUrl = "about:blank", int startLine = 1);
    }

    public interface IRequest
    {
        string Url { get; set; }
        string ReferrerUrl { get; }
        NameValueCollection Headers { get; set; }
    }

    public interface IResponse
    {
        int StatusCode { get; }
        NameValueCollection Headers { get; }
    }

    public interface IRequestCallback : IDisposable
    {
        bool IsDisposed { get; }
        void Continue(bool allow);
    }

    public enum CefReturnValue { Cancel, Continue, ContinueAsync }

    public enum UrlRequestStatus { Unknown, Success, IoPending, Canceled, Failed }

    public interface ICookieAccessFilter { }

    public interface IResourceHandler { }

    public interface IResponseFilter { }

    public interface IResourceRequestHandler : IDisposable
    {
        ICookieAccessFilter GetCookieAccessFilter(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request);
        IResourceHandler GetResourceHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request);
        IResponseFilter GetResourceResponseFilter(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response);
        CefReturnValue OnBeforeResourceLoad(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IRequestCallback callback);
        bool OnProtocolExecution(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request);
        void OnResourceLoadComplete(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response, UrlRequestStatus status, long receivedContentLength);
        void OnResourceRedirect(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response, ref string newUrl);
        bool OnResourceResponse(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response);
    }

    /// <summary>Asked for the handler of each resource a page loads; null loads it unhandled.</summary>
    public interface IRequestHandler
    {
        IResourceRequestHandler GetResourceRequestHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool isNavigation);
    }

    public interface IDisplayHandler
    {
        /// <summary>The icon links of a loaded page, as absolute URLs.</summary>
        void OnFaviconUrlChange(IWebBrowser chromiumWebBrowser, IBrowser browser, IList<string> urls);
    }

    /// <summary>The renderer stand-in takes no drag and drop and no keyboard: nothing to ask.</summary>
    public interface IDragHandler { }

    public interface IKeyboardHandler { }

    public interface ILifeSpanHandler
    {
        /// <summary>A page opens targetUrl in a new window; true cancels the popup.</summary>
        bool OnBeforePopup(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, string targetUrl);

        /// <summary>A page closes its window (window.close).</summary>
        void DoClose(IWebBrowser chromiumWebBrowser, IBrowser browser);
    }

    /// <summary>What a navigation serves as a download (Content-Disposition: attachment).</summary>
    public class DownloadItem
    {
        public string Url { get; set; }
        public string MimeType { get; set; }
        public string SuggestedFileName { get; set; }
        public long TotalBytes { get; set; }
    }

    public interface IDownloadHandler
    {
        void OnBeforeDownload(IWebBrowser chromiumWebBrowser, IBrowser browser, DownloadItem downloadItem);
    }

    public enum CefMenuCommand { NotFound = -1, Back = 100, Forward = 101, Reload = 102, StopLoad = 104, Print = 131, ViewSource = 132 }

    [Flags]
    public enum CefEventFlags { None = 0 }

    public interface IContextMenuParams { }

    public interface IMenuModel
    {
        int Count { get; }
        bool Remove(CefMenuCommand commandId);
        bool RemoveAt(int index);
        CefMenuCommand GetCommandIdAt(int index);
    }

    public interface IRunContextMenuCallback : IDisposable { }

    public interface IContextMenuHandler
    {
        void OnBeforeContextMenu(IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model);
        bool OnContextMenuCommand(IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters, CefMenuCommand commandId, CefEventFlags eventFlags);
        void OnContextMenuDismissed(IWebBrowser browserControl, IBrowser browser, IFrame frame);
        bool RunContextMenu(IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model, IRunContextMenuCallback callback);
    }

    public static class CefSharpSettings
    {
        public static bool WcfEnabled { get; set; }
    }

    public class BindingOptions
    {
        public static BindingOptions DefaultBinder { get; } = new BindingOptions();
    }

    public class AddressChangedEventArgs : EventArgs
    {
        public AddressChangedEventArgs(string address) { Address = address; }
        public string Address { get; }
    }

    public class TitleChangedEventArgs : EventArgs
    {
        public TitleChangedEventArgs(string title) { Title = title; }
        public string Title { get; }
    }

    public class LoadingStateChangedEventArgs : EventArgs
    {
        public LoadingStateChangedEventArgs(bool canGoBack, bool canGoForward, bool isLoading)
        {
            CanGoBack = canGoBack;
            CanGoForward = canGoForward;
            CanReload = true;
            IsLoading = isLoading;
        }

        public bool CanGoBack { get; }
        public bool CanGoForward { get; }
        public bool CanReload { get; }
        public bool IsLoading { get; }
    }

    public class FrameLoadEndEventArgs : EventArgs
    {
        public FrameLoadEndEventArgs(IFrame frame, string url, int httpStatusCode)
        {
            Frame = frame;
            Url = url;
            HttpStatusCode = httpStatusCode;
        }

        public IFrame Frame { get; }
        public string Url { get; }
        public int HttpStatusCode { get; }
    }
}

namespace CefSharp.Internals
{
    public class JavascriptBindingSettings
    {
        public bool LegacyBindingEnabled { get; set; }
    }

    /// <summary>
    /// The objects a page's script may call by name. The renderer stand-in runs no script, so
    /// they are only kept, for the host to find by name.
    /// </summary>
    public class JavascriptObjectRepository
    {
        private readonly Dictionary<string, object> objects = new Dictionary<string, object>();

        public JavascriptBindingSettings Settings { get; } = new JavascriptBindingSettings();

        public void Register(string name, object objectToBind, bool isAsync, BindingOptions options)
        {
            objects[name] = objectToBind;
        }

        public object this[string name] => objects.TryGetValue(name, out var value) ? value : null;
    }
}
