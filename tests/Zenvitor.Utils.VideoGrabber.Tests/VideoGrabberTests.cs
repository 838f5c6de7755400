using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using CefSharp;
using CefSharp.WinForms;
using Newtonsoft.Json.Linq;
using Xunit;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoGrabber.Global;
using Zenvitor.Utils.VideoGrabber.UserControlDetection;
using Zenvitor.Utils.VideoGrabber.UserControlLibrary;
using Zenvitor.Utils.VideoGrabber.UserControlLibrary.Forms;
using Zenvitor.Utils.VideoGrabber.Utilities;
using Detection = Zenvitor.Utils.VideoGrabber.UserControlDetection;
using Library = Zenvitor.Utils.VideoGrabber.UserControlLibrary;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Zenvitor.Utils.VideoGrabber.Tests
{
    /// <summary>The host's part: the local server, the callbacks and the language-changed notice.</summary>
    public class Host
    {
        public static readonly CloudApiServer.CloudApiServer Server = CloudApiServer.CloudApiServer.Shared;
        private static EventHandler _languageChanged;
        private static string _language = "English";

        static Host()
        {
            // The host's first call, as in its Main: WinForms opens its X connection before GDI+
            // starts (see the converter tests' fixture).
            Application.EnableVisualStyles();
            Initialization.Initialize();
            Initialization.SetCallbacks(() => false, key => key, () => _language,
                name => name == "CommonName" ? "Grabber" : name == "Version" ? "1.0" : null, name => null, (name, value) => { });
            Initialization.SetHandlers(null, handler => _languageChanged += handler);
        }

        public static void SetLanguage(string name)
        {
            _language = name;
            _languageChanged?.Invoke(null, EventArgs.Empty);
        }
    }

    public class VideoGrabberTests : IClassFixture<Host>
    {
        private readonly List<Tuple<string, string, NameValueCollection, NameValueCollection>> _detected = new List<Tuple<string, string, NameValueCollection, NameValueCollection>>();

        public VideoGrabberTests()
        {
            DetectedHttpService.DetectedHttp += (sender, e) =>
            {
                lock (_detected)
                    _detected.Add(e.Data);
            };
        }

        private List<string> DetectedUrls()
        {
            lock (_detected)
                return _detected.Select(item => item.Item2).ToList();
        }

        private static void Pump(Func<bool> done, int seconds = 20)
        {
            var until = DateTime.Now.AddSeconds(seconds);
            while (!done() && DateTime.Now < until)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
        }

        private static IEnumerable<T> Find<T>(Control control) =>
            control.Controls.OfType<Control>().SelectMany(child => (child is T found ? new[] { found } : new T[0]).Concat(Find<T>(child)));

        [Fact]
        public void Detection_OpensTabsOnLocalPagesAndListsOnlyTheVideoOfThePageThatHasOne()
        {
            using (var form = new Form { Size = new Size(900, 600) })
            {
                var detection = new Detection.UserControlDetection { Dock = DockStyle.Fill };
                detection.OpenTab("https://tab-a.example/sample/video.html");
                detection.OpenTab("https://tab-b.example/sample/text.html");
                form.Controls.Add(detection);
                form.Show();
                var header = Find<UserControlChromeHeader>(detection).Single();
                Pump(() => Find<ChromiumWebBrowser>(detection).Count(b => header[b.Name]?.Text != null) == 2 && DetectedUrls().Any(u => u.Contains("tab-a")));

                var browsers = Find<ChromiumWebBrowser>(detection).ToList();
                Assert.Equal(new object[] { "A page with a video", "A page without video" }, browsers.Select(b => b.Tag));
                Assert.Equal("A page without video", header[browsers[1].Name].Text);
                Assert.Equal("https://tab-b.example/sample/text.html", header[browsers[1].Name].Url);
                Pump(() => false, 1);
                var clip = _detected.Single(item => item.Item2.Contains("tab-"));
                Assert.Equal("https://tab-a.example/sample/clip.mp4", clip.Item2);
                Assert.Equal("https://tab-a.example/sample/video.html", clip.Item3["Referer"]);
                Assert.Equal("video/mp4", clip.Item4["Content-Type"]);
            }
        }

        [Fact]
        public void Detection_ClosingTheLastTabOpensTheStartPageInTheHostLanguage()
        {
            using (var form = new Form { Size = new Size(900, 600) })
            {
                var detection = new Detection.UserControlDetection { Dock = DockStyle.Fill };
                detection.OpenTab("https://close.example/sample/text.html");
                form.Controls.Add(detection);
                form.Show();
                var tabs = Find<TabControl>(detection).Single();
                Pump(() => tabs.TabPages.Count == 1);
                var first = tabs.TabPages[0].Name;
                detection.CloseTab(first);
                Pump(() => Find<ChromiumWebBrowser>(detection).Any(b => (b.Tag as string) == "Detector (en)"));

                Assert.Single(tabs.TabPages);
                Assert.NotEqual(first, tabs.SelectedTab.Name);
                Assert.Equal("https://client.detector.example/detecting?lang=en", Find<ChromiumWebBrowser>(detection).Single().Address);
            }
        }

        [Fact]
        public void Detection_EachStreamCarriesTheTitleOfItsOwnPageWhileTheWindowIsBusy()
        {
            using (var form = new Form { Size = new Size(900, 600) })
            {
                var detection = new Detection.UserControlDetection { Dock = DockStyle.Fill };
                detection.OpenTab("https://titles.example/first.html", "<title>First</title><video src=\"/sample/clip.mp4?first\"></video>");
                detection.OpenTab("https://titles.example/second.html", "<title>Second</title><video src=\"/sample/clip.mp4?second\"></video>");
                form.Controls.Add(detection);
                form.Show();
                // The pages load while the UI thread handles no message.
                SpinWait.SpinUntil(() => DetectedUrls().Count(u => u.Contains("titles.example")) == 2, 20000);

                lock (_detected)
                    Assert.Equal(new[] { "First first", "Second second" }, _detected.Where(item => item.Item2.Contains("titles.example"))
                        .Select(item => item.Item1 + " " + new Uri(item.Item2).Query.TrimStart('?')).OrderBy(s => s));
            }
        }

        [Fact]
        public void Library_ListsTheFilesInTheHostLanguageAndReloadsWhenTheLanguageChanges()
        {
            var file = Host.Server.Store(new byte[16], "downloaded.mp4");
            using (var form = new Form { Size = new Size(900, 600) })
            {
                var library = new Library.UserControlLibrary { Dock = DockStyle.Fill };
                form.Controls.Add(library);
                form.Show();
                // The page loads while the UI thread handles no message; the file carries the page's title.
                SpinWait.SpinUntil(() => DetectedUrls().Contains(file), 20000);
                lock (_detected)
                    Assert.Equal("Library (en)", _detected.Single(item => item.Item2 == file).Item1);

                Host.SetLanguage("ChineseSimplified");
                try
                {
                    var browser = Find<ChromiumWebBrowser>(library).Single();
                    Pump(() => (browser.Tag as string) == "Library (zh)");
                    Assert.Equal("https://client.portal.example/library?lang=zh", browser.Address);
                }
                finally
                {
                    Host.SetLanguage("English");
                }
            }
        }

        [Fact]
        public void WebsiteDialog_AddsAndEditsAWebsiteForThePage()
        {
            using (var form = new Form())
            {
                var browser = new ChromiumWebBrowser("about:blank");
                form.Controls.Add(browser);
                form.Show();
                var page = new SyncJsObject(browser, "library");

                Answer(editor =>
                {
                    Box(editor, "txtTitle").Text = "Sample";
                    Box(editor, "txtUrl").Text = "https://sample.example/";
                    Click(editor, "btnOK");
                });
                var added = JObject.Parse(page.AddWebsite());
                Assert.Equal("Sample", (string)added["Title"]);
                Assert.Equal("https://sample.example/", (string)added["Url"]);

                string shown = null;
                Answer(editor =>
                {
                    shown = Box(editor, "txtTitle").Text;
                    Box(editor, "txtTitle").Text = "Renamed";
                    Click(editor, "btnOK");
                });
                var edited = JObject.Parse(page.EditWebsite("Sample", "https://sample.example/"));
                Assert.Equal("Sample", shown);
                Assert.Equal("Renamed", (string)edited["Title"]);
                Assert.Equal("https://sample.example/", (string)edited["Url"]);

                Answer(editor => Click(editor, "btnCancel"));
                Assert.Null(page.AddWebsite());
            }
        }

        /// <summary>Acts on the website dialog once it is up (while ShowDialog runs).</summary>
        private static void Answer(Action<FormWebsiteEditor> act)
        {
            var timer = new System.Windows.Forms.Timer { Interval = 50 };
            timer.Tick += (sender, args) =>
            {
                var editor = Application.OpenForms.OfType<FormWebsiteEditor>().FirstOrDefault(f => f.Visible);
                if (editor != null)
                {
                    timer.Dispose();
                    act(editor);
                }
            };
            timer.Start();
        }

        private static TextBox Box(Form form, string name) => Find<TextBox>(form).Single(b => b.Name == name);

        private static void Click(Form form, string name) => Find<Button>(form).Single(b => b.Name == name).PerformClick();

        [Fact]
        public void IsMedia_TakesTypedMediaAndPlaylistsAndUntypedFilesByName()
        {
            NameValueCollection Headers(string type, string disposition = null) => new NameValueCollection { ["Content-Type"] = type, ["Content-Disposition"] = disposition };
            Assert.True(DetectedHttpService.IsMedia("https://a.example/watch", Headers("video/webm")));
            Assert.True(DetectedHttpService.IsMedia("https://a.example/live", Headers("application/vnd.apple.mpegurl; charset=utf-8")));
            Assert.True(DetectedHttpService.IsMedia("https://a.example/get?id=1", Headers("application/octet-stream", "attachment; filename=\"talk.mp3\"")));
            Assert.True(DetectedHttpService.IsMedia("https://a.example/v/clip.MP4", Headers(null)));
            Assert.False(DetectedHttpService.IsMedia("https://a.example/seg/001.ts", Headers("video/mp2t")));
            Assert.False(DetectedHttpService.IsMedia("https://a.example/clip.mp4.html", Headers("text/html")));
            Assert.False(DetectedHttpService.IsMedia("https://a.example/page.mp4", Headers("text/html")));
            Assert.False(DetectedHttpService.IsMedia("not a url", Headers("video/mp4")));
        }

        [Fact]
        public void ResourceRequests_GetTheAgentOfTheirHost()
        {
            var handler = new Detection.ResourceRequestHandler();
            var vendor = new Request("https://client.vendor.example/api");
            var other = new Request("https://other.example/page");
            var callback = new Callback();
            try
            {
                CefConfigs.UserAgent = " Agent/2 ";
                Assert.Equal(CefReturnValue.ContinueAsync, handler.OnBeforeResourceLoad(null, null, null, vendor, callback));
                Assert.True(callback.Allowed && callback.IsDisposed);
                Assert.Equal(CefReturnValue.Continue, handler.OnBeforeResourceLoad(null, null, null, other, null));
                Assert.Equal("Grabber 1.0", vendor.Headers["User-Agent"]);
                Assert.Equal("Agent/2", other.Headers["User-Agent"]);
                Assert.Equal("x", other.Headers["Kept"]);

                CefConfigs.UserAgent = " ";
                var unchanged = new Request("https://other.example/page");
                new Library.ResourceRequestHandler().OnBeforeResourceLoad(null, null, null, unchanged, null);
                Assert.Equal("Browser/1", unchanged.Headers["User-Agent"]);
            }
            finally
            {
                CefConfigs.UserAgent = null;
            }
        }

        [Fact]
        public void ResourceResponses_AreReportedWithAReferer_SaveOnTheSitesTheScriptsHandle()
        {
            var reports = new List<Tuple<object, string, NameValueCollection, NameValueCollection>>();
            EventHandler<DataEventArgs<Tuple<object, string, NameValueCollection, NameValueCollection>>> producer = (sender, e) => reports.Add(e.Data);
            var detection = new Detection.ResourceRequestHandler { Producer = producer };
            var library = new Library.ResourceRequestHandler { Producer = producer };
            var response = new Response();
            using (var browser = new ChromiumWebBrowser(null) { Tag = "Title" })
            {
                detection.OnResourceResponse(browser, null, new Frame("https://page.example/"), new Request("https://cdn.example/a.mp4"), response);
                detection.OnResourceResponse(browser, null, new Frame("https://page.example/"), new Request("https://cdn.example/b.mp4", "https://from.example/"), response);
                var withReferer = new Request("https://cdn.example/c.mp4", "https://from.example/");
                withReferer.Headers["Referer"] = "https://set.example/";
                detection.OnResourceResponse(browser, null, new Frame(null), withReferer, response);
                detection.OnResourceResponse(browser, null, new Frame(null), new Request("https://cdn.example/d.mp4"), response);
                detection.OnResourceResponse(browser, null, new Frame("https://vimeo.com/1"), new Request("https://cdn.example/e.mp4"), response);
                detection.OnResourceResponse(browser, null, new Frame("https://page.example/?ad=dai.google.com"), new Request("https://cdn.example/f.mp4"), response);
                library.OnResourceResponse(browser, null, new Frame("https://vimeo.com/1"), new Request("https://cdn.example/g.mp4"), response);
                library.OnResourceResponse(browser, null, new Frame("https://www.youtube.com/watch"), new Request("https://cdn.example/h.mp4"), response);
            }

            Assert.Equal(new[] { "a", "b", "c", "d", "g" }, reports.Select(r => r.Item2.Substring(20, 1)));
            Assert.Equal(new[] { "https://page.example/", "https://from.example/", "https://set.example/", "https://cdn.example/d.mp4", "https://vimeo.com/1" },
                reports.Select(r => r.Item3["Referer"]));
            Assert.Equal("Title", ((Tuple<string, NameValueCollection, NameValueCollection>)reports[0].Item1).Item1);
            Assert.Equal("video/mp4", reports[0].Item4["Content-Type"]);
        }

        [Fact]
        public void ContextMenu_LosesNavigationPrintingAndSourceAndTheSeparatorsAtItsEnds()
        {
            var model = new Menu(CefMenuCommand.Back, CefMenuCommand.Forward, CefMenuCommand.NotFound, CefMenuCommand.NotFound,
                CefMenuCommand.Reload, CefMenuCommand.NotFound, CefMenuCommand.Print, CefMenuCommand.ViewSource, CefMenuCommand.NotFound);
            new MenuHandler().OnBeforeContextMenu(null, null, null, null, model);
            Assert.Equal(new[] { CefMenuCommand.Reload }, model.Items.ToArray());
        }

        private class Request : IRequest
        {
            public Request(string url, string referrer = null)
            {
                Url = url;
                ReferrerUrl = referrer;
                Headers = new NameValueCollection { ["User-Agent"] = "Browser/1", ["Kept"] = "x" };
            }

            public string Url { get; set; }
            public string ReferrerUrl { get; }
            public NameValueCollection Headers { get; set; }
        }

        private class Response : IResponse
        {
            public int StatusCode => 200;
            public NameValueCollection Headers { get; } = new NameValueCollection { ["Content-Type"] = "video/mp4" };
        }

        private class Frame : IFrame
        {
            public Frame(string url) { Url = url; }
            public bool IsValid => true;
            public string Url { get; }
            public void ExecuteJavaScriptAsync(string code, string scriptUrl = "about:blank", int startLine = 1) { }
        }

        private class Callback : IRequestCallback
        {
            public bool Allowed;
            public bool IsDisposed { get; private set; }
            public void Continue(bool allow) => Allowed = allow;
            public void Dispose() => IsDisposed = true;
        }

        private class Menu : IMenuModel
        {
            public readonly List<CefMenuCommand> Items;
            public Menu(params CefMenuCommand[] items) { Items = items.ToList(); }
            public int Count => Items.Count;
            public bool Remove(CefMenuCommand commandId) => Items.Remove(commandId);
            public bool RemoveAt(int index) { Items.RemoveAt(index); return true; }
            public CefMenuCommand GetCommandIdAt(int index) => index < Items.Count ? Items[index] : CefMenuCommand.NotFound;
        }
    }
}
