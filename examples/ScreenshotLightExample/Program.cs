using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenshotLight;

namespace ScreenshotLightExample
{
    /// <summary>
    /// Does the host program's part for the screenshot library: sets it up as the recorder does
    /// (language, names, trial watermark, registration and file callbacks, save folder), captures
    /// a region of the screen and stamps the watermark (the user is not registered here), saves
    /// it, and with --interactive opens the screenshot editor on the frozen screen.
    /// Usage: ScreenshotLightExample.exe [output folder] [--interactive]
    /// </summary>
    static class Program
    {
        [STAThread]
        static int Main(string[] args)
        {
            string outDir = args.Length > 0 && !args[0].StartsWith("--") ? args[0] : Path.Combine(Path.GetTempPath(), "ScreenshotLightExample");
            Directory.CreateDirectory(outDir);

            AppConfig.AppLanguage = "English";
            Initialization.Initialize();
            Initialization.AppName = "Zenvitor Screen Recorder";
            Initialization.AppIdentifyName = Initialization.AppName;
            Initialization.WatermarkText = Initialization.AppName + " - Trial Version";
            Initialization.UseImageWatermark = false;
            Initialization.GetIfRegisteredCallback = () => false;
            Initialization.GetRegisteredEmailCallback = () => "";
            Screenshot.PresetSize = new[] { "1920x1080 (1080P)", "1280x720 (720P)", "640x480" };
            Screenshot.OnScreenshotFileSavedCallback = path => Console.WriteLine("saved: " + path);
            Screenshot.OnScreenshotFileUploadCallback = path => Console.WriteLine("upload asked: " + path);
            AppConfig.OutputAutoSaveDir = outDir;
            AppConfig.OutputAutoSaveFormat = "PNG";

            Rectangle region = Screen.PrimaryScreen.Bounds;
            region.Inflate(-region.Width / 4, -region.Height / 4);
            using (Image image = Screenshot.CaptureRectangle(region))
            {
                if (image == null)
                {
                    Console.WriteLine("the screen could not be read");
                    return 1;
                }
                Screenshot.AddWatermark(image);
                string path = Path.Combine(outDir, "region.png");
                image.Save(path, ImageFormat.Png);
                Console.WriteLine("captured {0} to {1}", region, path);
            }

            if (Array.IndexOf(args, "--interactive") >= 0)
            {
                // Drag out a region, draw with the toolbar, then Enter (save to the save folder,
                // or after a save as to that folder, and copy), Ctrl+S (save as), the right-click
                // menu (pin, print, upload) or Esc.
                Screenshot.DoScreenshot(0);

                // The recorder keeps running after the editor closes, so what it leaves open (a
                // pinned screenshot) stays until it is closed.
                var timer = new Timer { Interval = 200 };
                timer.Tick += (s, e) => { if (Application.OpenForms.Count == 0) Application.ExitThread(); };
                timer.Start();
                Application.Run();
            }

            Initialization.UnInitialize();
            return 0;
        }
    }
}
