using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenRecorder;

namespace ScreenRecorderHost
{
    /// <summary>
    /// Does a recorder host's part for the screen recorder library: loads its settings, takes the
    /// recording region (the middle of the screen, or with --select the one the user drags out on
    /// the frozen screen and confirms with Enter or a double-click) and puts the
    /// region's move handle on its top left corner. Dragging the handle moves the region, which is
    /// printed. The handle closes after three seconds, or with --interactive on a double-click.
    /// Usage: ScreenRecorderHost.exe [--select] [--interactive]
    /// </summary>
    static class Program
    {
        [STAThread]
        static int Main(string[] args)
        {
            RecorderConfig.LoadConfig();
            Console.WriteLine("settings: {0}, recordings go to {1}", RecorderConfig.FileConfig, RecorderConfig.OutputAutoSaveDir);

            Rectangle region = Screen.PrimaryScreen.Bounds;
            region.Inflate(-region.Width / 4, -region.Height / 4);
            if (Array.IndexOf(args, "--select") >= 0)
            {
                region = CaptureRegionProcessor.SelectScreenRegion(null, true);
                if (region.IsEmpty)
                {
                    Console.WriteLine("no region selected");
                    return 1;
                }
            }
            Console.WriteLine("region: {0}", region);

            using (var handle = new RecRegionMovingForm())
            {
                Rectangle start = region;
                handle.Location = region.Location;
                handle.MouseDown += (s, e) => start = region;
                handle.MouseDownMoving += (s, e) =>
                {
                    region = handle.CalculateNewRegion(start);
                    handle.Location = region.Location;
                    Console.WriteLine("region: {0}", region);
                };
                if (Array.IndexOf(args, "--interactive") >= 0)
                {
                    handle.DoubleClick += (s, e) => handle.Close();
                }
                else
                {
                    var timer = new Timer { Interval = 3000 };
                    timer.Tick += (s, e) => handle.Close();
                    timer.Start();
                }
                Application.Run(handle);
            }
            return 0;
        }
    }
}
