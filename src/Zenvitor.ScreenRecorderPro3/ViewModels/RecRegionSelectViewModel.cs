/*
 * Holds a recording-region selection: the chosen rectangle, the windows to pick from and the
 * desktop window captured when selection starts. ConvertRegionRect reads that captured desktop, so
 * BeginSelect must run before it is read.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.Utils.ScreenshotLight;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class RecRegionSelectViewModel : DialogViewModel
    {
        private Rectangle regionRect = Rectangle.Empty;
        public Rectangle RegionRect
        {
            get
            {
                return regionRect;
            }
            set
            {
                Set("RegionRect", ref regionRect, value,false);
                // ConvertRegionRect is derived from RegionRect, so its change is raised too.
                RaisePropertyChanged("ConvertRegionRect");
            }
        }
        public Rectangle ConvertRegionRect
        {
            get
            {
                var region = RegionRect;
                // Adds the desktop origin, in device-independent units, to the region's position,
                // then converts the whole rectangle to device-dependent units.
                var x = region.X + desktop.Location.X.ToDeviceIndependent();
                var y = region.Y + desktop.Location.Y.ToDeviceIndependent();
                return new Rectangle(x, y, region.Width, region.Height).ToDeviceDependent();
            }
        }
        private List<WindowDetails> winDetails = new List<WindowDetails>();
        public List<WindowDetails> WinDetails
        {
            get
            {
                return winDetails;
            }
        }
        private WindowDetails desktop = null;
        public WindowDetails Desktop
        {
            get
            {
                // Before BeginSelect, the desktop window is fetched anew on every read.
                if (desktop == null)
                {
                    return WindowDetails.GetDesktopWindow();
                }
                else
                {
                    return desktop;
                }
            }
        }
        public void BeginSelect(List<WindowDetails> winDetails)
        {
            this.winDetails = winDetails;
            // Captured before RegionRect is reset, so the ConvertRegionRect notification uses the
            // new desktop.
            desktop = WindowDetails.GetDesktopWindow();
            RegionRect = Rectangle.Empty;
        }
        public void Dispose()
        {
            // A background task waits 500 ms and then forces a garbage collection.
            Task.Factory.StartNew(() =>
            {
                System.Threading.Thread.Sleep(500);
                System.GC.Collect();
            });
        }

    }
}
