/*
 * Manages three reusable non-modal windows: the recording float window, the region-select float
 * dialog and the rec-edit box window. Each window is held in a private static field. Show creates
 * the window through the dialog service on first use and re-shows the kept one afterwards, and
 * Hide keeps it for reuse. Close closes the window and nulls the field, so the next Show builds a
 * new one. The region helper mirrors visibility into RegionFloat.IsShow, and the rec-edit helper
 * clears RecEdit.Opener on close.
 */
using System;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class FloatDialogViewModelHelper
    {
        private static MvvmDialogs.IWindow floatDialogInst = null;
        public static void Show()
        {
            // The float view model's location is updated before every show, whether the window is
            // new or reused.
            ViewModelLocator.Instance.Float.UpdateWindowLocation();
            if (floatDialogInst != null)
            {
                floatDialogInst.Show();
            }
            else
            {
                // The window is created without an owner view model.
                floatDialogInst = ViewModelLocator.DefaultDialogService.Show<RecordingFloatWindow>(ViewModelLocator.Instance.Float);
            }
        }

        public static void Hide()
        {
            floatDialogInst?.Hide();
        }

        public static void Close()
        {
            floatDialogInst?.Close();
            floatDialogInst = null;
        }
    }

    static class SelectRegionFloatDialogHelper
    {
        private static MvvmDialogs.IWindow regionFloatDialogInst = null;
        public static void Show()
        {
            ViewModelLocator.Instance.RegionFloat.UpdateWindowLocation();
            if (regionFloatDialogInst != null)
            {
                regionFloatDialogInst.Show();
            }
            else
            {
                regionFloatDialogInst = ViewModelLocator.DefaultDialogService.Show<SelectRegionFloatDialog>(ViewModelLocator.Instance.RegionFloat);
            }
            // IsShow is set after the window is shown or created, and both Hide and Close set it
            // back to false.
            ViewModelLocator.Instance.RegionFloat.IsShow = true;
        }

        public static void Hide()
        {
            regionFloatDialogInst?.Hide();
            ViewModelLocator.Instance.RegionFloat.IsShow = false;
        }

        public static void Close()
        {
            regionFloatDialogInst?.Close();
            regionFloatDialogInst = null;
            ViewModelLocator.Instance.RegionFloat.IsShow = false;
        }
    }

    static class RecEditBoxWindowViewModelHelper
    {
        private static MvvmDialogs.IWindow recEditBoxWindowInst = null;

        public static bool IsWindowVisible
        {
            get
            {
                // Only a WindowWrapper exposes the underlying WPF window. Any other instance, or
                // none at all, reads as not visible.
                System.Windows.Window w = (recEditBoxWindowInst as MvvmDialogs.DialogFactories.WindowWrapper)?.CurrentWindow;
                return w != null && w.IsVisible;
            }
        }

        public static void Show()
        {
            if (recEditBoxWindowInst != null)
            {
                recEditBoxWindowInst.Show();
            }
            else
            {
                recEditBoxWindowInst = ViewModelLocator.DefaultDialogService.Show<RecEditBoxWindow>(ViewModelLocator.Instance.RecEdit);
            }
        }
        /// <summary>
        /// Forwards to the RecEditBoxWindow's own SetOwner and swallows any exception thrown on the
        /// way. Nothing happens before Show has created the window.
        /// </summary>
        public static void SetOwner()
        {
            try
            {
                if (recEditBoxWindowInst != null)
                {
                    ((recEditBoxWindowInst as MvvmDialogs.DialogFactories.WindowWrapper).CurrentWindow as RecEditBoxWindow).SetOwner();
                }
            }
            catch (Exception)
            {
            }
        }

        public static void Hide()
        {
            recEditBoxWindowInst?.Hide();
        }

        public static void Close()
        {
            recEditBoxWindowInst?.Close();
            recEditBoxWindowInst = null;
            ViewModelLocator.Instance.RecEdit.Opener = null;
        }
    }
}
