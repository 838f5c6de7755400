namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    /// <summary>
    /// Hiding a modeless dialog the dialog service opened (the float toolbar, the region toolbar,
    /// the webcam picture): the window behind the service's IWindow is hidden.
    /// </summary>
    static class WindowWrapperExt
    {
        public static void Hide(this MvvmDialogs.IWindow window)
        {
            (window as MvvmDialogs.DialogFactories.WindowWrapper)?.CurrentWindow?.Hide();
        }
    }
}
