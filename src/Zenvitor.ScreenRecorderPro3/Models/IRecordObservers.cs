using System;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>Told by ScheduleTaskManager when the scheduled tasks or their states change.</summary>
    interface IScheduleTaskNotifyObserver
    {
        void OnScheduleTaskNotify(bool hasTask, int countDown, string taskName, bool running);
    }

    /// <summary>A window that registers the global hotkeys on its handle.</summary>
    interface IHotkeySetter
    {
        IntPtr HotkeyWindowHandle { get; set; }
        bool UpdateHotkeys(bool setOptionsIfFail, bool userSetting);
    }

    /// <summary>A file shown in a list that can be dragged out as a file.</summary>
    interface IFileItem
    {
        string FullPath { get; }
        bool Exists { get; }
    }

    /// <summary>The sender and event of a command bound to an event.</summary>
    class ExCommandParameter
    {
        public object Sender { get; set; }
        public EventArgs EventArgs { get; set; }
        public object Parameter { get; set; }
    }
}
