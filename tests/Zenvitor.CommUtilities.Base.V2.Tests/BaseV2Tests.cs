using System;
using System.Collections.Concurrent;
using System.Collections.Specialized;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;
using Zenvitor.CommUtilities.Base.V2.Helpers;
using Zenvitor.CommUtilities.Base.V2.Models;
using Zenvitor.CommUtilities.Base.V2.Product;
using Zenvitor.CommUtilities.Base.V2.Unlimited;

namespace Zenvitor.CommUtilities.Base.V2.Tests
{
    public class BaseV2Tests
    {
        private static readonly EnumProductID Recorder = (EnumProductID)166;

        [Fact]
        public void CatalogueComesFromTheEmbeddedJson()
        {
            Assert.Equal(new[] { Recorder }, CommProduct.GetAllProductIDs());
            Assert.Equal("zenvitor-screen-recorder-pro", CommProduct.GetProductIdentify(Recorder));
            Assert.Equal(Recorder, CommProduct.GetProductID("zenvitor-screen-recorder-pro"));

            var info = CommProduct.GetProductInfo(Recorder, "English", "unlimited");
            Assert.Equal("Zenvitor Screen Recorder Pro", info.Name);
            Assert.Equal("166", info.ID);
            Assert.Equal("https://store.zenvitor.example/store/screen-recorder-pro.html", info.StoreUrl);
            Assert.Equal("https://www.zenvitor.example/support", info.FAQUrl);
            Assert.StartsWith("Copyright © " + DateTime.Now.Year + " Zenvitor", CommProduct.GetCopyright("English"));
        }

        /// <summary>A language the data lacks gets the English entry; an unknown product gets nothing.</summary>
        [Fact]
        public void CatalogueFallsBackToEnglish()
        {
            Assert.Equal("Zenvitor Screen Recorder Pro", CommProduct.GetProductInfo(Recorder, "French", "saas").Name);
            Assert.Null(CommProduct.GetProductInfo((EnumProductID)7, "English", "saas"));
        }

        [Fact]
        public void UnlimitedCheckRefusesPlainStartAndForeignParent()
        {
            UnlimitedClient.AuthorizeCheck(false, new[] { "recorder.exe" });
            Assert.False(UnlimitedClient.LaunchedByUnlimited);
            Assert.False(UnlimitedClient.Authorized);

            // Arguments naming a parent that is not the Unlimited launcher authorise nothing.
            UnlimitedClient.AuthorizeCheck(false, new[] { "UmlimitedArgs=parent=" + Process.GetCurrentProcess().Id + "&email=a@b.example&port=1" });
            Assert.True(UnlimitedClient.LaunchedByUnlimited);
            Assert.False(UnlimitedClient.Authorized);
            Assert.Null(UnlimitedClient.AuthorizedUserEmail);
        }

        /// <summary>
        /// A listener started on a worker thread (no synchronization context) outlives a client
        /// that connects and sends nothing, and hands on a message far larger than one segment whole.
        /// </summary>
        [Fact]
        public void EasyTcpListenerOnAWorkerThreadGetsWholeMessages()
        {
            var tcp = new EasyTcp();
            var received = new BlockingCollection<string>();
            tcp.OnDataReceived += (sender, data) => received.Add(data);
            var worker = new Thread(() => tcp.StartListen());
            worker.Start();
            worker.Join();
            Assert.True(tcp.IsListening);
            try
            {
                new TcpClient(IPAddress.Loopback.ToString(), tcp.Port).Close();
                string text = new string('\u00e9', 300000);
                tcp.SendData(text, IPAddress.Loopback.ToString(), tcp.Port);

                string got = null;
                while (got != text && received.TryTake(out got, 10000))
                {
                }
                Assert.Equal(text, got);
            }
            finally
            {
                tcp.StopListen();
            }
        }

        /// <summary>
        /// The login query is added to a page address whose own query holds an escaped ampersand
        /// and a repeated key, and whose fragment is kept once.
        /// </summary>
        [Fact]
        public void CombineUrlWithQueryKeepsTheUrlsQueryAndFragment()
        {
            string url = Utils.CombineUrlWithQuery("https://www.zenvitor.example/v?t=a%26b&tag=x&tag=y#top",
                new NameValueCollection { { "uid", "7" }, { "api_token", "k+/=" } });
            Assert.Equal("https://www.zenvitor.example/v?t=a%26b&tag=x&tag=y&uid=7&api_token=k%2B%2F%3D#top", url);
        }

        /// <summary>A Taiwanese system starts in Traditional Chinese, a mainland one in Simplified.</summary>
        [Fact]
        public void AutoLanguageFollowsTheChineseRegion()
        {
            var culture = Thread.CurrentThread.CurrentCulture;
            try
            {
                Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("zh-TW");
                Assert.Equal("ChineseTraditional", LangHelper.GetAutoLanguage());
                Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("zh-CN");
                Assert.Equal("ChineseSimplified", LangHelper.GetAutoLanguage());
            }
            finally { Thread.CurrentThread.CurrentCulture = culture; }
        }
    }
}
