using System.ComponentModel;
using System.Drawing;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.Utils.ScreenshotLight;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// Lets the user draw a recording region over the screen (RecRegionSelectWindow), snapping
    /// to the open windows.
    /// </summary>
    static class SelectRegionModel
    {
        /// <summary>
        /// The chosen region in screen pixels, or Rectangle.Empty when the choice was cancelled or
        /// is smaller than minWidth x minHeight.
        /// </summary>
        public static Rectangle SelectRegion(INotifyPropertyChanged ownerViewModel, Rectangle currentRegion, int minWidth, int minHeight)
        {
            var vm = ViewModelLocator.Instance.RegionSelect;
            vm.BeginSelect(WindowDetails.GetCurrentWindowDetails(100));
            try
            {
                if (RecRegionSelectWindowHelper.Show(ownerViewModel, vm) != true)
                    return Rectangle.Empty;
                var region = vm.ConvertRegionRect;
                return region.Width < minWidth || region.Height < minHeight ? Rectangle.Empty : region;
            }
            finally
            {
                vm.Dispose();
            }
        }
    }
}
