using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using CefSharp;
using CefSharp.WinForms;
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.Utils.VideoGrabber.Utilities
{
    /// <summary>
    /// Loads the page's icon and hands it on; the sender is the browser control.
    /// </summary>
    internal class DisplayHandler : IDisplayHandler
    {
        public event EventHandler<DataEventArgs<Icon>> FaviconChanged;

        public void OnFaviconUrlChange(IWebBrowser chromiumWebBrowser, IBrowser browser, IList<string> urls)
        {
            var url = urls?.FirstOrDefault(s => !string.IsNullOrWhiteSpace(s));
            if (url == null)
            {
                return;
            }
            Task.Run(async () =>
            {
                try
                {
                    using (var stream = await HttpHelper.Download(url))
                    using (var memory = new MemoryStream())
                    {
                        stream.CopyTo(memory);
                        memory.Position = 0;
                        FaviconChanged.Raise(chromiumWebBrowser, DataEventArgs.Create(new Icon(memory)));
                    }
                }
                catch
                {
                    // A page without a usable icon keeps the default one.
                }
            });
        }
    }

    /// <summary>Nothing is dragged into or out of the pages.</summary>
    internal class DragHandler : IDragHandler
    {
    }

    /// <summary>The pages get the keyboard as the browser hands it on.</summary>
    internal class KeyboardHandler : IKeyboardHandler
    {
    }

    /// <summary>
    /// A page's popup opens as a tab of its own through OpenTab (in place where there are no tabs);
    /// a page that closes its window closes its tab through CloseTab.
    /// </summary>
    internal class LifeSpanHandler : ILifeSpanHandler
    {
        public Action<string, string> OpenTab { get; set; }

        public Action<string> CloseTab { get; set; }

        public bool OnBeforePopup(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, string targetUrl)
        {
            if (OpenTab != null)
            {
                OpenTab(targetUrl, null);
            }
            else
            {
                (chromiumWebBrowser as ChromiumWebBrowser)?.Load(targetUrl);
            }
            return true;
        }

        public void DoClose(IWebBrowser chromiumWebBrowser, IBrowser browser)
        {
            CloseTab?.Invoke(((Control)chromiumWebBrowser).Name);
        }
    }

    /// <summary>
    /// A file that a page serves as a download is reported to Producer like a response, with its
    /// type, name and size as the response headers; the browser itself does not save it.
    /// </summary>
    internal class DownloadHandler : IDownloadHandler
    {
        public EventHandler<DataEventArgs<Tuple<object, string, NameValueCollection, NameValueCollection>>> Producer { get; set; }

        public void OnBeforeDownload(IWebBrowser chromiumWebBrowser, IBrowser browser, DownloadItem downloadItem)
        {
            try
            {
                var requestHeaders = new NameValueCollection { ["Referer"] = browser.MainFrame?.Url ?? downloadItem.Url };
                var responseHeaders = new NameValueCollection();
                if (!string.IsNullOrWhiteSpace(downloadItem.MimeType))
                {
                    responseHeaders["Content-Type"] = downloadItem.MimeType;
                }
                if (!string.IsNullOrWhiteSpace(downloadItem.SuggestedFileName))
                {
                    responseHeaders["Content-Disposition"] = $"attachment; filename=\"{downloadItem.SuggestedFileName}\"";
                }
                if (downloadItem.TotalBytes >= 0)
                {
                    responseHeaders["Content-Length"] = downloadItem.TotalBytes.ToString();
                }
                var headers = Tuple.Create(((Control)chromiumWebBrowser).Tag as string, requestHeaders, responseHeaders);
                Producer.Raise(chromiumWebBrowser, DataEventArgs.Create(Tuple.Create((object)headers, downloadItem.Url, requestHeaders, responseHeaders)));
            }
            catch
            {
            }
        }
    }
}
