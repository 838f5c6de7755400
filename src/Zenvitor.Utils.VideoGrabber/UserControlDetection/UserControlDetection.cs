/*
 * Hosts a set of Chromium browser pages inside a WinForms TabControl whose own tab row is hidden,
 * while a separate header control draws the tabs and owns the tab list. Pages and header tabs
 * share a string key, which becomes both the TabPage name and the browser name. The header raises
 * add, remove, clear, activate and navigate events, which this control turns into creating,
 * disposing, selecting or steering browsers. Browser events flow back through Rx subscriptions to
 * update the header's tab info. OpenTab and CloseTab calls made before OnLoad are queued and
 * replayed there, and whenever the last page goes away a default page is opened again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Reactive;
using System.Reactive.Concurrency;
using System.Reactive.Linq;
using System.Reactive.Subjects;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using CefSharp;
using CefSharp.Internals;
using CefSharp.WinForms;
using Newtonsoft.Json.Linq;
using Zenvitor.CommUtilities.Native;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;
using Zenvitor.Utils.VideoGrabber.Utilities;
using MenuHandler = Zenvitor.Utils.VideoGrabber.UserControlLibrary.MenuHandler;
// ReSharper disable EmptyGeneralCatchClause

namespace Zenvitor.Utils.VideoGrabber.UserControlDetection
{
    public partial class UserControlDetection : UserControl
    {
        /// <summary>
        /// Start page; GetDefaultUrl appends a lang query to it, and AddPage uses it as the base
        /// URL for raw HTML when no address is given.
        /// </summary>
        private const string DefaultUrl = "https://client.detector.example/detecting";

        /// <summary>
        /// Matches "var t=" followed by a brace-delimited object using .NET balancing groups: each
        /// "{" pushes onto pair and each "}" pops it, and (?(pair)(?!)) fails the match if any
        /// brace is left open. With ExplicitCapture only the named group t is captured.
        /// </summary>
        private static readonly Regex VimeoSourceJsRegex = new Regex(
            @"var t=(?'t'{[^{}]*(((?'pair'{)[^{}]*)+((?'-pair'})[^{}]*)+)*(?(pair)(?!))})",
            RegexOptions.IgnoreCase | RegexOptions.ExplicitCapture | RegexOptions.Compiled);

        /// <summary>
        /// Every browser subscription in AddPage takes this token, so cancelling it in Dispose
        /// detaches all of them at once.
        /// </summary>
        private readonly CancellationTokenSource _cancelSubscribe;

        private IContainer components;

        /// <summary>
        /// Set in OnLoad; until then OpenTab and CloseTab only record requests in the two queues
        /// below instead of calling the header.
        /// </summary>
        private bool _loaded;

        /// <summary>
        /// Pending (url, html) open requests, replayed in order by OnLoad.
        /// </summary>
        private readonly IList<Tuple<string, string>> _toOpenTabs;

        /// <summary>
        /// Pending tab keys to close, replayed by OnLoad only when no opens were queued.
        /// </summary>
        private readonly IList<string> _toCloseTabs;

        /// <summary>
        /// Starts with a no-op handler so raising it never needs a subscriber; raised with the URL
        /// whenever the header reports AddPageToDownload.
        /// </summary>
        public event Action<string> UrlAddToDownload = _ => { };

        public UserControlDetection()
        {
            _cancelSubscribe = new CancellationTokenSource();
            _toOpenTabs = new List<Tuple<string, string>>();
            _toCloseTabs = new List<string>();
            // The queues are created before this, and the header handlers are wired after it,
            // because BindingControlData attaches to tabHeader, which InitializeComponent creates.
            InitializeComponent();
            ResizeRedraw = true;
            DoubleBuffered = true;
            BindingControlData();
        }

        /// <summary>
        /// Hides focus rectangles on this control.
        /// </summary>
        protected override bool ShowFocusCues => false;

        /// <summary>
        /// Synchronized locks on the instance, so this serializes with CloseTab and the page
        /// methods. It is also handed to each browser's LifeSpanHandler, so requests raised by the
        /// browser come through here.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public void OpenTab(string url, string html = null)
        {
            if (_loaded)
            {
                tabHeader.OpenTab(url, html);
            }
            else
            {
                _toOpenTabs.Add(Tuple.Create(url, html));
            }
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public void CloseTab(string key)
        {
            if (_loaded)
            {
                tabHeader.CloseTab(key);
            }
            else
            {
                _toCloseTabs.Add(key);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Subscriptions are cancelled before the browsers are disposed, so no further
                // browser events are delivered to this control while it is torn down. Browsers are
                // not in components, so each one in every page is disposed explicitly here.
                _cancelSubscribe.Cancel();
                tabControl.TabPages.OfType<TabPage>()
                    .SelectMany(page => page.Controls.OfType<ChromiumWebBrowser>())
                    .ForEach(browser => browser.Dispose());
                
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // Hides the TabControl's own tab row: flat buttons, fixed item size with height 1,
            // then bounds pushed past the parent's client area. Example: a 1800x1020 parent gives
            // bounds from (-4,-5) to (1804,1024), so the borders fall outside the visible area.
            tabControl.Dock = DockStyle.None;
            tabControl.Anchor = AnchorStyles.Left | AnchorStyles.Top | AnchorStyles.Right | AnchorStyles.Bottom;
            tabControl.Appearance = TabAppearance.FlatButtons;
            tabControl.SizeMode = TabSizeMode.Fixed;
            tabControl.ItemSize = new Size(0, 1);
            tabControl.Margin = new Padding(0);
            tabControl.Padding = new Point(0, 0);

            var r = tabControl.Parent.ClientRectangle;
            tabControl.Bounds = Rectangle.FromLTRB(r.Left - 4, r.Top - 5, r.Right + 4, r.Bottom + 4);

            // Set before the replay, so any OpenTab or CloseTab call made from here on goes
            // straight to the header.
            _loaded = true;

            if (DesignMode)
            {
                return;
            }

            // Queued opens take priority: if any exist they are replayed and the method returns,
            // so queued closes are not replayed and no default page is opened. Only when nothing
            // was queued to open are closes replayed and the default page added.
            if (_toOpenTabs.Any())
            {
                _toOpenTabs.ForEach(item => tabHeader.OpenTab(item.Item1, item.Item2));
                _toOpenTabs.Clear();
                return;
            }
            else if (_toCloseTabs.Any())
            {
                _toCloseTabs.ForEach(item => tabHeader.CloseTab(item));
                _toCloseTabs.Clear();
            }
            var searchParam = Lang.GetLangCode(CallbackService.CurrentLanguageName());

            tabHeader.OpenTab(GetDefaultUrl(searchParam), null);
        }

        /// <summary>
        /// A language code of "hk" in any case is sent as "zh"; every other code passes through
        /// unchanged. Example: "en" gives DefaultUrl?lang=en, and "HK" gives DefaultUrl?lang=zh.
        /// </summary>
        private static string GetDefaultUrl(string langCode)
        {
            return string.Format("{0}?lang={1}", DefaultUrl,
                string.Equals(langCode, "hk", StringComparison.OrdinalIgnoreCase) ? "zh" : langCode);
        }

        private void BindingControlData()
        {
            // AddPage data is (key, address, html); PageControl data is (key, url, action code).
            tabHeader.AddPage += (sender, args) =>
            {
                AddPage(args.Data.Item1, args.Data.Item2, args.Data.Item3);
            };

            tabHeader.RemovePage += (sender, args) => RemovePage(args.Data);
            tabHeader.ClearPage += (sender, args) => ClearPage();
            tabHeader.ActivePage += (sender, args) =>
            {
                // Pages are found by name, and AddPage names each page with the header's key;
                // IndexOfKey yields -1 when no page has that key.
                tabControl.SelectedIndex = tabControl.TabPages.IndexOfKey(args.Data);
            };

            tabHeader.PageControl += (sender, args) => PageControl(args.Data.Item1, args.Data.Item2, args.Data.Item3);

            tabHeader.AddPageToDownload += (sender, e) =>
            {
                UrlAddToDownload?.Invoke(e.Data);
            };
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        private void AddPage(string key, string address, string html)
        {
            // The request and download handlers share DetectedHttpService.Producer. A blank
            // address falls back to the default page in the current language.
            var displayHandler = new DisplayHandler();
            var requestHandler = new RequestHandler();
            requestHandler.ResourceRequestHandler.Producer = DetectedHttpService.Producer;

            var searchParam = Lang.GetLangCode(CallbackService.CurrentLanguageName());
            var nav = string.IsNullOrWhiteSpace(address) ? GetDefaultUrl(searchParam) : address;
            var browser = new ChromiumWebBrowser(nav)
            {
                Name = key,
                AllowDrop = false,
                DisplayHandler = displayHandler,
                DragHandler = new DragHandler(),
                KeyboardHandler = new KeyboardHandler(),
                MenuHandler = new MenuHandler(),
                LifeSpanHandler = new LifeSpanHandler
                {
                    OpenTab = OpenTab,
                    CloseTab = CloseTab
                },
                RequestHandler = requestHandler,
                DownloadHandler = new DownloadHandler { Producer = DetectedHttpService.Producer }
            };

            // The object is registered with isAsync false, so its methods are called
            // synchronously, which in CefSharp relies on the WCF setting turned on here. Legacy
            // binding exposes "CSharpObject" to page script without an explicit bind call.
            CefSharpSettings.WcfEnabled = true;
            browser.JavascriptObjectRepository.Settings.LegacyBindingEnabled = true;
            browser.JavascriptObjectRepository.Register("CSharpObject", new SyncJsObject(browser, "detect"), false, BindingOptions.DefaultBinder);

            // Each handler below updates the header, so the stream is observed on a scheduler
            // built from this control before the handler runs.
            Observable.FromEventPattern<AddressChangedEventArgs>(h => browser.AddressChanged += h, h => browser.AddressChanged -= h)
                .ObserveOn(new ControlSchedulerEx(this))
                .Subscribe(BrowserOnAddressChanged, _cancelSubscribe.Token);

            // The title is stored on browser.Tag in Do, before ObserveOn, so the tag is set on the
            // thread that raised the event.
            Observable.FromEventPattern<TitleChangedEventArgs>(h => browser.TitleChanged += h, h => browser.TitleChanged -= h)
                .Do(pattern => browser.Tag = pattern.EventArgs.Title)
                .ObserveOn(new ControlSchedulerEx(this))
                .Subscribe(BrowserOnTitleChanged, _cancelSubscribe.Token);

            Observable.FromEventPattern<LoadingStateChangedEventArgs>(h => browser.LoadingStateChanged += h, h => browser.LoadingStateChanged -= h)
                .ObserveOn(new ControlSchedulerEx(this))
                .Subscribe(BrowserOnLoadingStateChanged, _cancelSubscribe.Token);

            // Not moved to this control's scheduler: the handler only reads the event args and
            // runs script on the frame.
            Observable.FromEventPattern<FrameLoadEndEventArgs>(h => browser.FrameLoadEnd += h, h => browser.FrameLoadEnd -= h)
                .Subscribe(BrowserOnFrameLoadEnd, _cancelSubscribe.Token);

            Observable.FromEventPattern<DataEventArgs<Icon>>(h => displayHandler.FaviconChanged += h, h => displayHandler.FaviconChanged -= h)
                .ObserveOn(new ControlSchedulerEx(this))
                .Subscribe(BrowserHandlerOnFaviconChanged, _cancelSubscribe.Token);

            var page = new TabPage
            {
                Name = key,
                AllowDrop = false,
                Visible = false
            };

            // Right and bottom padding equal Width % 2 and Height % 2, so the area inside the
            // padding always has even dimensions. Example: a 1801x1021 page gets padding
            // (0,0,1,1), leaving 1800x1020.
            page.Resize += new EventHandler((sender, args) =>
            {
                    if (sender is Control c)
                    {
                        c.Padding = new Padding(0, 0, c.Width % 2, c.Height % 2);
                    }
            });

            page.Controls.Add(browser);
            tabControl.TabPages.Add(page);
            tabControl.SelectedIndex = tabControl.TabPages.IndexOf(page);

            // With raw HTML the page starts hidden and is shown only after a frame finishes
            // loading. BeginInvoke is used because FrameLoadEnd is raised off the UI thread.
            if (!string.IsNullOrWhiteSpace(html))
            {
				var url = string.IsNullOrWhiteSpace(address) ? DefaultUrl : address;
                browser.LoadHtml(html, url);
                browser.FrameLoadEnd += (o, e) =>
                {
                    BeginInvoke(new Action(() => page.Visible = true));
                };
            }
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        private void RemovePage(string key)
        {
            var page = tabControl.TabPages[key];
            if (page != null)
            {
                page
                    .Controls.OfType<ChromiumWebBrowser>().ToArray()
                    .ForEach(browser =>
                    {
                        page.Controls.Remove(browser);
                        browser.Dispose();
                    });
                tabControl.TabPages.Remove(page);
            }

            // When the last page is gone the header is asked for a default tab, which comes back
            // here through the AddPage event.
            if (tabControl.TabPages.Count <= 0)
            {
                var searchParam = Lang.GetLangCode(CallbackService.CurrentLanguageName());
                tabHeader.OpenTab(GetDefaultUrl(searchParam), null);
            }
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        private void ClearPage()
        {
            // Disposes every browser on every page, then drops all pages; the count check after
            // Clear always passes, so a default tab is always requested.
            tabControl.TabPages.OfType<TabPage>()
                .ForEach(page =>
                {
                    page
                        .Controls.OfType<ChromiumWebBrowser>().ToArray()
                        .ForEach(browser =>
                        {
                            page.Controls.Remove(browser);
                            browser.Dispose();
                        });
                });
            tabControl.TabPages.Clear();

            if (tabControl.TabPages.Count <= 0)
            {
                var searchParam = Lang.GetLangCode(CallbackService.CurrentLanguageName());
                tabHeader.OpenTab(GetDefaultUrl(searchParam), null);
            }
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        private void PageControl(string key, string url, int action)
        {
            // A non-blank url wins over the action code. Codes are 1 back, 2 forward, 3 reload and
            // 4 stop; any other code does nothing. SingleOrDefault expects at most one browser per
            // page, which is what AddPage adds.
            var page = tabControl.TabPages[key];
            if (page != null)
            {
                var browser = page.Controls.OfType<ChromiumWebBrowser>().SingleOrDefault();
                if (browser != null)
                {
                    if (!string.IsNullOrWhiteSpace(url))
                    {
                        browser.Load(url);
                    }
                    else
                    {
                        switch (action)
                        {
                            case 1:
                                browser.GetBrowser().GoBack();
                                break;
                            case 2:
                                browser.GetBrowser().GoForward();
                                break;
                            case 3:
                                browser.Reload();
                                break;
                            case 4:
                                browser.Stop();
                                break;
                        }
                    }
                }
            }
        }

        private void BrowserOnAddressChanged(EventPattern<AddressChangedEventArgs> pattern)
        {
            // The sender's Name is the tab key; the header returns null for keys it no longer
            // holds, and then the event is ignored.
            if (pattern.Sender is Control browser)
            {
                var tabInfo = tabHeader[browser.Name];
                if (tabInfo != null)
                {
                    tabInfo.Url = pattern.EventArgs.Address;
                }
            }
        }

        private void BrowserOnTitleChanged(EventPattern<TitleChangedEventArgs> pattern)
        {
            if (pattern.Sender is Control browser)
            {
                var tabInfo = tabHeader[browser.Name];
                if (tabInfo != null)
                {
                    tabInfo.Text = pattern.EventArgs.Title;
                }
            }
        }

        private void BrowserOnLoadingStateChanged(EventPattern<LoadingStateChangedEventArgs> pattern)
        {
            if (pattern.Sender is Control control)
            {
                var tabInfo = tabHeader[control.Name];
                if (tabInfo != null)
                {
                    tabInfo.CanGoBack = pattern.EventArgs.CanGoBack;
                    tabInfo.CanGoForward = pattern.EventArgs.CanGoForward;
                    tabInfo.CanReload = pattern.EventArgs.CanReload;
                    tabInfo.IsLoading = pattern.EventArgs.IsLoading;
                    // The favicon is cleared when loading starts, so the icon shown comes from the
                    // FaviconChanged event for the new page.
                    if (tabInfo.IsLoading)
                    {
                        tabInfo.Favicon = null;
                    }
                }
            }
        }

        private void BrowserHandlerOnFaviconChanged(EventPattern<DataEventArgs<Icon>> pattern)
        {
            // Only acts when the sender raised by the display handler is a Control whose name
            // matches a header tab.
            if (pattern.Sender is Control browser)
            {
                var tabInfo = tabHeader[browser.Name];
                if (tabInfo != null)
                {
                    tabInfo.Favicon = pattern.EventArgs.Data;
                }
            }
        }

        private void BrowserOnFrameLoadEnd(EventPattern<FrameLoadEndEventArgs> pattern)
        {
            try
            {
                var uri = new Uri(pattern.EventArgs.Url).ForceCanonical();
                var host = uri.Host;
                if (new[] { "youtube.com", "youtu.be" }
                    .Any(s => host.Contains(s, StringComparison.OrdinalIgnoreCase)))
                {
                    pattern.EventArgs.Frame?.ExecuteJavaScriptAsync(InjectScriptService.ScriptYoutube);
                }
                else if (new[] { "vimeo.com" }
                    .Any(s => host.Contains(s, StringComparison.OrdinalIgnoreCase)))
                {
                    pattern.EventArgs.Frame?.ExecuteJavaScriptAsync(InjectScriptService.ScriptVimeo);
                }
                else if (new[] { "cctalk.com" }
                    .Any(s => host.Contains(s, StringComparison.OrdinalIgnoreCase)))
                {
                    pattern.EventArgs.Frame?.ExecuteJavaScriptAsync(InjectScriptService.ScriptCCTalk);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns a Tuple of kind ("progressive" or "hls"), URL and title, or null. Matching
        /// starts at the first "var t="; if it is absent, idx is -1 and Match throws, which the
        /// catch turns into null. Progressive files are ranked by width, then height, descending,
        /// and the first non-blank url wins. Example: widths 640 and 1920 yield the 1920 entry.
        /// </summary>
        private static object GetUrlFromVimeoSourceJS(string script)
        {
            try
            {
                const string var_t = "var t=";
                var idx = script.IndexOf(var_t, StringComparison.OrdinalIgnoreCase);
                var match = VimeoSourceJsRegex.Match(script, idx);
                if (match.Success)
                {
                    var jsonString = match.Groups["t"].Value;

                    var obj = JToken.Parse(jsonString);

                    var title = obj?["video"]?["title"]?.Value<string>();

                    var progressive = obj?["request"]?["files"]?["progressive"];

                    var progressiveUrl = progressive?.OrderByDescending(
                            token => token?["width"]?.Value<double>()).ThenByDescending(
                            token => token?["height"]?.Value<double>())
                        .Select(token => token?["url"]?.Value<string>())
                        .FirstOrDefault(s => !string.IsNullOrWhiteSpace(s));

                    if (!string.IsNullOrWhiteSpace(progressiveUrl))
                    {
                        return Tuple.Create("progressive", progressiveUrl,title);
                    }

                    // Falls back to HLS only when no progressive URL was found. The cdn named by
                    // default_cdn is tried first.
                    var hls = obj?["request"]?["files"]?["hls"];
                    var defaultAll = hls?["default_cdn"]?.Value<string>();

                    var hlsUrl = hls?["cdns"]?[defaultAll]?["url"]?.Value<string>();

                    // Used when default_cdn names no entry with a url; the cdns entries are
                    // searched for the first non-blank url.
                    if (string.IsNullOrWhiteSpace(hlsUrl))
                    {
                        hlsUrl = hls?["cdns"]?
                            .Select(s=>s.Value<string>("url"))
                            .FirstOrDefault(s => !string.IsNullOrWhiteSpace(s));
                    }

                    if (!string.IsNullOrWhiteSpace(hlsUrl))
                    {
                        return Tuple.Create("hls", hlsUrl,title);
                    }
                }
            }
            catch
            {
            }

            return null;
        }
    }
}
