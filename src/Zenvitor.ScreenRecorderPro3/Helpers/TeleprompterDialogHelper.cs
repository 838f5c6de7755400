/*
 * Controls one teleprompter window through the static windowInst reference and the
 * UIRecOptions.IsShowTeleprompter flag. That flag gates Show, so no second window is created while
 * it is set. Close, Min and Topmost act through the window's TeleprompterViewModel, while
 * PlayOrPause calls the TeleprompterWindow itself.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class TeleprompterDialogHelper
    {
        public static MvvmDialogs.IWindow windowInst = null;
        public static void Show()
        {
            if (!UIRecOptions.IsShowTeleprompter)
            {
                windowInst = ViewModelLocator.DefaultDialogService.Show<TeleprompterWindow>(new TeleprompterViewModel());
                UIRecOptions.IsShowTeleprompter = true;
            }
        }

        public static void Close()
        {
            // The flag is cleared before closing. Show can then create a new window even though
            // windowInst still holds the old reference.
            UIRecOptions.IsShowTeleprompter = false;
            if (windowInst != null)
            {
                var tvm = windowInst.DataContext as TeleprompterViewModel;
                tvm.CloseWindow.Invoke();
            }
        }

        public static void Min()
        {
            if (windowInst != null)
            {
                var tvm = windowInst.DataContext as TeleprompterViewModel;
                tvm.MinWindow.Invoke();
            }
        }

        public static void Topmost(bool top)
        {
            // The change is marshalled through the application dispatcher, so this method can be
            // called from a non-UI thread.
            System.Windows.Application.Current.Dispatcher.Invoke(() =>
            {
                if (windowInst != null)
                {
                    var tvm = windowInst.DataContext as TeleprompterViewModel;
                    tvm.TeleprompterTopmost = top;
                }
            });
        }

        public static void PlayOrPause()
        {
            if (windowInst != null)
            {
                var win = (windowInst as MvvmDialogs.DialogFactories.WindowWrapper).CurrentWindow as TeleprompterWindow;
                win.PlayOrPause();
            }
        }
    }
}
