/*
 * Builds the list of windows that can be locked for recording and opens the window picker dialog
 * with it. GetAllWindows reconciles the shared cache in UIRecOptions.Instance.DisPlayWindowInfo
 * with a fresh WindowEnumerator.FindAll scan. It then filters the cache, refreshes each window's
 * rectangle, and copies the survivors into the static WindowsSource collection. Show must call
 * GetAllWindows first. When nothing qualifies, it shows a message box instead of the dialog. The
 * same WindowsSource instance is handed to every view model, so each refresh clears and refills
 * that one collection.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Collections.Generic;
using System.Collections.ObjectModel;

using MvvmDialogs;

using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;

using Zenvitor.ScreenRecorderPro3.Localization;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class ApplicationWindowHelper
    {
        #region field

        private static ObservableCollection<WindowDisplay> WindowsSource = new ObservableCollection<WindowDisplay>();

        #endregion

        #region public methods

        public static void Show(INotifyPropertyChanged ownerViewModel, ApplicationViewModel vm)
        {
            GetAllWindows();
            // WindowsSource is created once and never reassigned, so only the count decides; zero
            // means no window passed the lock filters.
            if (WindowsSource != null && WindowsSource.Count < 1)
                MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, Localization.Localization.Get("LockWindowText"), Localization.Localization.Get("WindowArea"),
                    System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk);
            else
            {
                vm.WindowsSource = WindowsSource;
                ViewModelLocator.DefaultDialogService.ShowDialog<ApplicationWindow>(ownerViewModel, vm);
            }
        }
        #endregion

        #region 获取当前所有窗体、锁定窗体相关
        public static void GetAllWindows()
        {
            // Cleared before the scan so that a null or empty enumeration leaves the list empty,
            // which makes Show fall back to the message box.
            WindowsSource.Clear();
            List<WindowInfo> lstInfo = WindowEnumerator.FindAll();
            if (lstInfo != null
                && lstInfo.Count > 0)
            {
                List<IntPtr> lstHandle = lstInfo.Select(i => i.Hwnd).ToList();
                // Snapshot of the cached handles taken before any removal, so the second pass
                // below compares against the cache as it was.
                List<IntPtr> lstVHandle = UIRecOptions.Instance.DisPlayWindowInfo.Select(i => i.Hwnd).ToList();
                List<IntPtr> lstApp = new List<IntPtr>();
                foreach (IntPtr hwnd in lstVHandle)
                {
                    if (!lstHandle.Contains(hwnd))
                    {
                        lstApp.Add(hwnd);
                    }
                }
                if (lstApp.Count > 0)
                {
                    // Walks backwards so RemoveAt does not shift entries still to be visited, and
                    // stops at index 1, so the first cached entry is kept even when its handle is
                    // gone; e.g. with 5 entries stale at 2 and 4, index 4 goes first, then 2.
                    for (int i = UIRecOptions.Instance.DisPlayWindowInfo.Count - 1; i >= 1; i--)
                    {
                        if (lstApp.Contains(UIRecOptions.Instance.DisPlayWindowInfo[i].Hwnd))
                            UIRecOptions.Instance.DisPlayWindowInfo.RemoveAt(i);
                    }
                }
                // The list is reused to collect handles seen now but absent from the cache.
                lstApp.Clear();
                foreach (IntPtr hwnd in lstHandle)
                {
                    if (!lstVHandle.Contains(hwnd))
                    {
                        lstApp.Add(hwnd);
                    }
                }
                if (lstApp.Count > 0)
                {
                    WindowEnumerator.GetWindowProperties(lstApp);
                }
                // From here lstInfo holds cache entries, not the raw scan: DefaultPredicate
                // filters first, then LockWindowPredicate runs on the updated rectangles.
                lstInfo = UIRecOptions.Instance.DisPlayWindowInfo.FindAll(WindowEnumerator.DefaultPredicate);
                lstInfo = WindowEnumerator.UpdateWindowRect(lstInfo).FindAll(WindowEnumerator.LockWindowPredicate);
                for (int i = 0; i < lstInfo.Count; i++)
                {
                    WindowInfo w = lstInfo[i];
                    WindowsSource.Add(new WindowDisplay
                    {
                        Title = w.Title,
                        ClassName = w.ClassName,
                        Hwnd = w.Hwnd,
                        IsWow64 = w.IsWow64
                    });
                }
            }
        }

        #endregion
    }
}
