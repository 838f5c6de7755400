// Stand-in for the Windows API Code Pack's taskbar progress (Microsoft.WindowsAPICodePack.Taskbar,
// not served): the progress on a window's taskbar button, over WPF's TaskbarItemInfo.
using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Shell;

namespace Microsoft.WindowsAPICodePack.Taskbar
{
    /// <summary>The taskbar button's progress states (Windows API Code Pack's names).</summary>
    public enum TaskbarProgressBarState
    {
        NoProgress,
        Indeterminate,
        Normal,
        Error,
        Paused,
    }

    /// <summary>
    /// Stand-in for the Code Pack's TaskbarManager (not served): the progress shown on a window's
    /// taskbar button, through WPF's TaskbarItemInfo of the window with that handle. A handle that
    /// is no WPF window of this program is ignored.
    /// </summary>
    public class TaskbarManager
    {
        public static TaskbarManager Instance { get; } = new TaskbarManager();

        public void SetProgressState(TaskbarProgressBarState state, IntPtr windowHandle)
        {
            var info = GetInfo(windowHandle);
            if (info != null)
            {
                info.ProgressState = (TaskbarItemProgressState)Enum.Parse(typeof(TaskbarItemProgressState),
                    state == TaskbarProgressBarState.NoProgress ? "None" : state.ToString());
            }
        }

        /// <summary>E.g. 30 of 100 fills the button to 30 %.</summary>
        public void SetProgressValue(int currentValue, int maximumValue, IntPtr windowHandle)
        {
            var info = GetInfo(windowHandle);
            if (info != null && maximumValue > 0)
            {
                if (info.ProgressState == TaskbarItemProgressState.None)
                {
                    info.ProgressState = TaskbarItemProgressState.Normal;
                }
                info.ProgressValue = Math.Max(0, Math.Min(1, (double)currentValue / maximumValue));
            }
        }

        private static TaskbarItemInfo GetInfo(IntPtr windowHandle)
        {
            var window = HwndSource.FromHwnd(windowHandle)?.RootVisual as Window;
            if (window == null)
            {
                return null;
            }
            return window.TaskbarItemInfo ?? (window.TaskbarItemInfo = new TaskbarItemInfo());
        }
    }
}
