/*
 * Opens the non-modal video play window, keeping one view model in a private static field and
 * returning it. A call for the same path while the window is still bound only brings that window
 * to the front. Any other call closes and frees the previous window first. With an edit window's
 * view model, the new view model takes over its buffer, size, duration, position and player;
 * without one, its own player opens the file.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class VideoPlayWindowHelper
    {
        private static VideoPlayWindowViewModel instance = null;
        public static VideoPlayWindowViewModel Show(INotifyPropertyChanged ownerViewModel, string filePath, long bitrate, float fps,
            bool needRestoreMainUI = false,
            VideoEditWindowViewModel videoEditWindowViewModel = null)
        {
            if (string.IsNullOrEmpty(filePath))
            {
                return null;
            }

            if (instance != null)
            {
                if (instance.BoundedWindow != null && instance.FilePath == filePath)
                {
                    instance.BringToFront();
                    return instance;
                }
                else
                {
                    // The old view model's RestoreMainUIOnClose is set false before it is closed.
                    // Unlike the edit window helper, its value is not carried into
                    // needRestoreMainUI.
                    instance.RestoreMainUIOnClose = false;
                    instance.CloseCommand?.Execute(null);
                    instance.Free();
                }
            }

            instance = new VideoPlayWindowViewModel()
            {
                VideoBitrate = bitrate,
                VideoFrameRate = fps,
                RestoreMainUIOnClose = needRestoreMainUI
            };
            if (videoEditWindowViewModel != null)
            {
                instance.Ptrbuf = videoEditWindowViewModel.Ptrbuf;
                instance.VideoSize = videoEditWindowViewModel.VideoSize;
                instance.Duration = videoEditWindowViewModel.VideoPlayer.TotalDuration;
                instance.CurrentTime = videoEditWindowViewModel.CurrentTime;
                instance.VideoPlayer = videoEditWindowViewModel.VideoPlayer;
                // The shared player starts paused unless the edit player is currently Playing; for
                // example, a paused edit player gives PauseOnStart true.
                instance.VideoPlayer.PauseOnStart = !(videoEditWindowViewModel.VideoPlayer.CurPlayState == VideoPlayer.PlayState.Playing);
            }
            instance.FilePath = filePath;
            // Without an edit view model the window's own player opens the file.
            if (videoEditWindowViewModel == null)
            {
                instance.VideoPlayer.Initialize(filePath);
            }

            if (ownerViewModel != null)
            {
                ViewModelLocator.DefaultDialogService.Show<VideoPlayWindow>(ownerViewModel, instance);
            }
            else
            {
                ViewModelLocator.DefaultDialogService.Show<VideoPlayWindow>(instance);
            }

            return instance;
        }
    }
}
