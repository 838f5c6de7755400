/*
 * Opens the camera recording window without blocking, and raises the static OnClosed event when
 * that window closes.
 */
using System;

using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.ViewModels;

using MvvmDialogs.DialogFactories;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class CameraRecordingWindowHelper
    {
        public static void Show(CameraRecordingViewModel vm)
        {
            var modelLess = ViewModelLocator.DefaultDialogService.Show<CameraRecordingWindow>(vm) as WindowWrapper;
            // Each call adds a handler to the new window's Closed event, so every opened window
            // reports its own close.
            modelLess.CurrentWindow.Closed += (s, e) =>
            {
                OnClosed?.Invoke();
            };
        }
        /// <summary>
        /// Static, so subscribers stay attached across windows until they unsubscribe.
        /// </summary>
        public static event Action OnClosed;
    }
}
