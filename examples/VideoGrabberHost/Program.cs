using System;
using System.Windows.Forms;
using Zenvitor.Utils.VideoGrabber;
using Zenvitor.Utils.VideoGrabber.UserControlDetection;
using Zenvitor.Utils.VideoGrabber.UserControlLibrary;
using Zenvitor.Utils.VideoGrabber.Utilities;

namespace VideoGrabberHost
{
    /// <summary>
    /// The host's part for the grabber library: start it up, hand it the language and app
    /// callbacks, embed the detector and the library, and list what they detect. Each URL on the
    /// command line opens in a tab of its own. Without ZENVITOR_SERVER the local stand-in server
    /// is started in-process and every page comes from it.
    /// </summary>
    internal static class Program
    {
        [STAThread]
        private static void Main(string[] args)
        {
            if (string.IsNullOrEmpty(Environment.GetEnvironmentVariable("ZENVITOR_SERVER")))
            {
                Console.WriteLine("Pages from " + CloudApiServer.CloudApiServer.Shared.BaseAddress);
            }
            Application.EnableVisualStyles();
            Initialization.Initialize();
            Initialization.SetCallbacks(() => false, name => name, () => "English",
                name => name == "CommonName" ? "VideoGrabberHost" : name == "Version" ? "1.0" : null, name => null, (name, value) => { });

            using (var form = new Form { Text = "Video Grabber", Width = 1000, Height = 700 })
            {
                var detected = new ListBox { Dock = DockStyle.Bottom, Height = 120 };
                var detection = new UserControlDetection { Dock = DockStyle.Fill };
                foreach (var url in args)
                {
                    detection.OpenTab(url);
                }
                Action<string> list = line =>
                {
                    Console.WriteLine(line);
                    form.BeginInvoke((Action)(() => detected.Items.Add(line)));
                };
                DetectedHttpService.DetectedHttp += (sender, e) => list($"{e.Data.Item2} ({e.Data.Item4["Content-Type"]}) on \"{e.Data.Item1}\"");
                DetectedRtmpService.DetectedRtmp += (sender, e) => list(e.Data);
                detection.UrlAddToDownload += url => list("To download: " + url);

                var tabs = new TabControl { Dock = DockStyle.Fill };
                tabs.TabPages.Add("Detector");
                tabs.TabPages[0].Controls.Add(detection);
                tabs.TabPages[0].Controls.Add(detected);
                tabs.TabPages.Add("Library");
                tabs.TabPages[1].Controls.Add(new UserControlLibrary { Dock = DockStyle.Fill });
                form.Controls.Add(tabs);
                Application.Run(form);
            }
            Initialization.UnInitialize();
        }
    }
}
