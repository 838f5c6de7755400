/*
 * Shows the video repair window modally, wrapping the given VideoRepair in a new view model.
 */
using System.ComponentModel;
using MvvmDialogs;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class VideoRepairDialogHelper
    {
        #region public methods
        public static void Show(INotifyPropertyChanged ownerViewModal, VideoRepair videoRepair)
        {
            // The result is ignored; the VideoRepair object passed in goes straight to the view
            // model.
            ViewModelLocator.DefaultDialogService.ShowDialog<VideoRepairWindow>(ownerViewModal, new VideoRepairViewModel(videoRepair));
        }
        #endregion
    }
}
