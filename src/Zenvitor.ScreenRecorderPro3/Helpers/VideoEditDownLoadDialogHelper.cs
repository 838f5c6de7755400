/*
 * Shows the VideoEditDownLoad dialog modally over the given owner with a new view model. The
 * dialog result is ignored.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class VideoEditDownLoadDialogHelper
    {
        public static void Show(INotifyPropertyChanged ownerViewModel)
        {
            var vm = new VideoEditDownLoadViewModel();
            ViewModelLocator.DefaultDialogService.ShowDialog<VideoEditDownLoad>(ownerViewModel, vm);
        }

    }
}
