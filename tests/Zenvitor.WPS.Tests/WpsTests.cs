using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace Zenvitor.WPS.Tests
{
    public class WpsTests
    {
        /// <summary>Collects the lines the analytics stand-in writes in place of sending.</summary>
        class Lines : TraceListener
        {
            public readonly List<string> All = new List<string>();
            public override void Write(string message) { }
            public override void WriteLine(string message) { if (message.StartsWith("Report.TrackEvent")) All.Add(message); }
        }

        [Fact]
        public void TrackSendsActionAndFieldsOnceReportingIsOn()
        {
            var lines = new Lines();
            Trace.Listeners.Add(lines);
            try
            {
                WPS.Track("sdk-init");
                Assert.Empty(lines.All);

                WPS.InitReportZenvitor("531", "Recorder");
                var fields = new Dictionary<object, object> { { "user_id", "u1" } };
                WPS.Track("sdk-logged-in", fields);
                Assert.Single(lines.All);
                Assert.Equal("sdk-logged-in", fields["action"]);

                // A dictionary that already holds "action", or an app id that is no short, drops the event.
                WPS.Track("sdk-login", new Dictionary<object, object> { { "action", "x" } });
                WPS.InitReportZenvitor("app", "Recorder");
                WPS.Track("sdk-login");
                Assert.Single(lines.All);
            }
            finally
            {
                Trace.Listeners.Remove(lines);
                WPS.InitReportZenvitor(null, null, false);
            }
        }

        [Fact]
        public void ConfigReadsSkuListAndDefaultFromJson()
        {
            var path = Path.GetTempFileName();
            try
            {
                File.WriteAllText(path, "{\"skushow\":{\"skulist\":[{\"sku\":\"pro\",\"badgeVisible\":true,\"badge\":{\"name\":\"Pro\",\"icon\":\"pro.svg\"}}],\"default\":{\"guideText\":\"join\"}}}");
                WpsConfig.WpsConfigPath = path;
                var config = WpsConfig.GetWpsConfig();
                Assert.Equal("pro", config.SkuList[0].Sku);
                Assert.True(config.SkuList[0].BadgeVisible);
                Assert.Equal("pro.svg", config.SkuList[0].Badge.Icon);
                Assert.Equal("", config.SkuList[0].ExplainText);
                Assert.Equal("join", config.Default.GuideText);

                File.WriteAllText(path, "not json");
                Assert.Null(WpsConfig.GetWpsConfig());
                WpsConfig.WpsConfigPath = path + ".missing";
                Assert.Null(WpsConfig.GetWpsConfig());
                WpsConfig.WpsConfigPath = "";
                Assert.Null(WpsConfig.GetWpsConfig());
            }
            finally
            {
                File.Delete(path);
            }
        }

        /// <summary>Without the native SDK, init fails quietly and events are refused with 4.</summary>
        [Fact]
        public void ReportWithoutSdkRefusesEvents()
        {
            WpsReport.Init(IntPtr.Zero, "u1", "token");
            Assert.Equal(4, WpsReport.PostCommonEvent("record_start", IntPtr.Zero));
            Assert.Equal(4, WpsReport.SendCommonEvent("record_start", IntPtr.Zero, 100));
        }
    }
}
