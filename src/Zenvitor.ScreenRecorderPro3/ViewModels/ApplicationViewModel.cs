/*
 * Lets the user choose an open application window and locks recording to it. GetAllWindows
 * reconciles the cached list UIRecOptions.DisPlayWindowInfo against a fresh enumeration, filters
 * the result and fills WindowsSource for the view. OnOK takes the first selected row and passes
 * its handle to LockWindow. LockWindow switches the shared UIRecOptions into window-region mode
 * and refreshes the main window and region overlay. If no window qualifies, a message is shown and
 * OnOK runs with nothing selected, so no window is locked.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using log4net;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class ApplicationViewModel : DialogViewModel
    {
        private static ILog log = LogManager.GetLogger(typeof(SetDisplayViewModel));

        /// <summary>
        /// Static, so the SVG is loaded once and shared by every instance.
        /// </summary>
        private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("screenWindowNormal");

        public UIRecOptions UIRecOptions => UIRecOptions.Instance;

        public override ImageSource Logo => logo;
        public ObservableCollection<WindowDisplay> WindowsSource
        {
            get { return windowsSource; }
            set
            {
                Set("WindowsSource", ref windowsSource, value);
            }
        }
        private ObservableCollection<WindowDisplay> windowsSource = new ObservableCollection<WindowDisplay>();
        public ApplicationViewModel()
             : base()
        {
        }

        /// <summary>
        /// The first row with IsSelected wins. With no selection the handle stays IntPtr.Zero,
        /// nothing is locked, and OnOK still returns true.
        /// </summary>
        protected override bool OnOK()
        {
            base.OnOK();
            var hwnd = IntPtr.Zero;
            foreach (var item in WindowsSource)
            {
                if (item.IsSelected)
                {
                    hwnd = item.Hwnd;
                    break;
                }
            }

            if (hwnd != IntPtr.Zero)
            {
                LockWindow(hwnd);
            }

            return true;
        }

        /// <summary>
        /// The order matters. The region settings are written before EndSelectWindow is raised and
        /// before UpdateMainLocation runs, so listeners see the new window and rectangle.
        /// </summary>
        public void LockWindow(IntPtr win)
        {
            var main = ViewModelLocator.Instance.Main;
            main.ListVisibility = Visibility.Collapsed;
            // Saves the current visibility so it can be restored after the target rectangle is
            // read.
            Visibility windowVisibility = ViewModelLocator.Instance.Main.WindowVisibility;
            ViewModelLocator.Instance.Main.WindowVisibility = Visibility.Hidden;
            ViewModelLocator.Instance.Main.WindowState = WindowState.Normal;
            // The rectangle read here becomes SelectedRegion.
            var rect = WindowHelper.GetWindowRect(win);
            UIRecOptions.GameModeOn = false;
            UIRecOptions.RecordRegionEnabled = true;
            ViewModelLocator.Instance.Main.WindowVisibility = windowVisibility;
            UIRecOptions.SelectedWindow = win;
            UIRecOptions.SelectedRegion = rect;
            UIRecOptions.RegionMode = Models.RecordModel.SupportedRegionMode.Window;
            UIRecOptions.RaiseEvent("EndSelectWindow");
            ViewModelLocator.Instance.Main.UpdateMainLocation();
            UIRecOptions.LockSizeRatio = false;
            main.RecRegin.ShowLockWindowTip = true;
            main.RecRegin.UpdateVisible();
        }

        public void GetAllWindows()
        {
            WindowsSource.Clear();

            // A fresh enumeration that is compared by handle against the cache. Only the handle
            // list from it is used further on.
            var windowInfos = WindowEnumerator.FindAll(null, false);


            if (windowInfos != null && windowInfos.Count > 0)
            {
                List<IntPtr> currentHandles = windowInfos.Select(i => i.Hwnd).ToList();
                List<IntPtr> cachedHandles = UIRecOptions.DisPlayWindowInfo.Select(i => i.Hwnd).ToList<IntPtr>();
                 


                // First pass collects cached handles that no longer exist. For example, with cache
                // {A,B,C} and current {B,C,D}, it collects A.
                List<IntPtr> listRemove = new List<IntPtr>();
                foreach (IntPtr intPtr in cachedHandles)
                {
                    if (!currentHandles.Contains(intPtr))
                    {
                        listRemove.Add(intPtr);
                    }
                }
                if (listRemove.Count > 0)
                {
                    // Walks backwards so that RemoveAt does not shift items not yet visited. The
                    // bound i >= 1 leaves the entry at index 0 in place.
                    for (int i = UIRecOptions.DisPlayWindowInfo.Count - 1; i >= 1; i--)
                    {
                        if (listRemove.Contains(UIRecOptions.DisPlayWindowInfo[i].Hwnd))
                        {
                            UIRecOptions.DisPlayWindowInfo.RemoveAt(i);
                        }
                    }
                }
                // The list is reused for the second pass, which collects current handles missing
                // from the cache. In the example above that is {D}.
                listRemove.Clear();

                foreach (IntPtr intPtr in currentHandles)
                {
                    if (!cachedHandles.Contains(intPtr))
                    {
                        listRemove.Add(intPtr);
                    }
                }

                if (listRemove.Count > 0)
                {
                    // Only the handles that are new since the last call go to GetWindowProperties.
                    WindowEnumerator.GetWindowProperties(listRemove);
                }

                // The displayed list comes from the cache, not the fresh enumeration. It is
                // filtered by DefaultPredicate, rectangles are refreshed, and it is then filtered
                // again by LockWindowPredicate.
                windowInfos = UIRecOptions.DisPlayWindowInfo.FindAll(WindowEnumerator.DefaultPredicate);
                windowInfos = WindowEnumerator.UpdateWindowRect(windowInfos).FindAll(WindowEnumerator.LockWindowPredicate);

                for (int i = 0; i < windowInfos.Count; i++)
                {
                    var wi = windowInfos[i];
                    // Each row copies only the title, class name, handle and IsWow64. IsSelected
                    // starts at its default.
                    WindowsSource.Add(new WindowDisplay {Title=wi.Title,ClassName=wi.ClassName,Hwnd=wi.Hwnd,IsWow64=wi.IsWow64 });
                }
            }
            // 没有可选App应用是
            if (WindowsSource != null && WindowsSource.Count < 1)
            {
                MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, Localization.Localization.Get("LockWindowText"), Localization.Localization.Get("WindowArea"),
                    MessageBoxButton.OK, MessageBoxImage.Asterisk);
                // OnOK finds no selected row here, so it returns without calling LockWindow.
                OnOK();
            }
        }
    }
}
