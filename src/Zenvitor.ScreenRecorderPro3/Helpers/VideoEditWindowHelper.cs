/*
 * Opens the non-modal video edit window and keeps its view model in the public static instance
 * field, so only the latest edit window is tracked. The file-based Show reuses a bound window for
 * the same path. Otherwise it closes and frees the previous view model before building a new one.
 * The owner-only overload always replaces instance with a new, empty view model and does not touch
 * the previous one.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class VideoEditWindowHelper
    {
        public static VideoEditWindowViewModel instance = null;
        public static void Show(INotifyPropertyChanged ownerViewModel, string filePath, long bitrate, float fps,
            bool needRestoreMainUI,
            RecordAVFile LocateFile = null)
        {
            if (string.IsNullOrEmpty(filePath))
            {
                return;
            }

            if (instance != null)
            {
                // A window that is still bound to the same path is brought to the front instead of
                // being reopened.
                if (instance.BoundedWindow != null && instance.FilePath == filePath)
                {
                    instance.BringToFront();
                    return;
                }
                else
                {
                    // The old view model's RestoreMainUIOnClose is carried into needRestoreMainUI.
                    // It is then set false on the old view model before that window is closed and
                    // freed.
                    if (instance.RestoreMainUIOnClose)
                    {
                        needRestoreMainUI = true;
                    }
                    instance.RestoreMainUIOnClose = false;
                    instance.CloseCommand?.Execute(null);
                    instance.Free();
                }
            }

            UIRecOptions.Instance.SetFullForegroundWindow(false);

            instance = new VideoEditWindowViewModel()
            {
                FilePath = filePath,
                VideoBitrate = bitrate,
                VideoFrameRate = fps,
                RestoreMainUIOnClose = needRestoreMainUI,
                FirstLocateFile = LocateFile
            };

            // Without an owner view model, the window is shown unowned.
            if (ownerViewModel != null)
            {
                ViewModelLocator.DefaultDialogService.Show<VideoEditWindow>(ownerViewModel, instance);
            }
            else
            {
                ViewModelLocator.DefaultDialogService.Show<VideoEditWindow>(instance);
            }
        }

        public static void Show(INotifyPropertyChanged ownerViewModel)
        {
            instance = new VideoEditWindowViewModel();
            if (ownerViewModel != null)
            {
                ViewModelLocator.DefaultDialogService.Show<VideoEditWindow>(ownerViewModel, instance);
            }
            else
            {
                ViewModelLocator.DefaultDialogService.Show<VideoEditWindow>(instance);
            }
        }
    }
}
