/*
 * Backs a dialog that lists top-level windows as checkable WindowDisplay rows. A lazily created
 * shared instance is offered, but the public constructor can also build separate instances. Each
 * instance fills WindowsSource once, at construction, through GetAllWindows. That method prunes
 * stale handles from the cached UIRecOptions.DisPlayWindowInfo, fetches properties for newly seen
 * handles, and pre-checks rows whose handle is already in DisPlayWindowInt. Closing writes the
 * checked handles back into DisPlayWindowInt and, split by IsWow64, into the App.arg32 and
 * App.arg64 strings, then reports the count and cancels the dialog.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using log4net;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class SetDisplayViewModel : DialogViewModel
    {
        private static ILog log = LogManager.GetLogger(typeof(SetDisplayViewModel));

        private static object mutex = new object();

        private static SetDisplayViewModel _instance = null;


        /// <summary>
        /// This is a double-checked lock. The outer null test skips locking once the instance
        /// exists, and the inner test stops two threads that both saw null from each creating an
        /// instance.
        /// </summary>
        public static SetDisplayViewModel Instance
        {
            get
            {
                if (_instance == null)
                {
                    lock (mutex)
                    {
                        if (_instance == null)
                        {
                            _instance = new SetDisplayViewModel();
                        }
                    }
                }
                return _instance;
            }
        }


       private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("diplay-normal");

        public override ImageSource Logo
        {
            get 
            {
                return logo;
            }
        }

       

        private bool isFloatSource;
        public bool IsFloatSource
        {
            get { return isFloatSource; }
            set { Set(() => IsFloatSource, ref isFloatSource, value); }
        }

        private ObservableCollection<WindowDisplay> windowsSource = new ObservableCollection<WindowDisplay>();
        public ObservableCollection<WindowDisplay> WindowsSource
        {
            get { return windowsSource; }
            set { Set(() => WindowsSource, ref windowsSource, value); }
        }

        private int selectedWindowsIndex;
        public int SelectedWindowsIndex
        {
            get
            {
                return this.selectedWindowsIndex;
            }

            set
            {
                Set(() => SelectedWindowsIndex, ref selectedWindowsIndex, value);
            }
        }

        /// <summary>
        /// Defaults are square corners with 20-unit padding. The constructor swaps these for
        /// 12-unit rounded top corners and zero padding when AppSettings.IsWin10 is false.
        /// </summary>
        private CornerRadius winChromeRadius = new CornerRadius(0);
        public CornerRadius WinChromeRadius
        {
            get
            {
                return winChromeRadius;
            }
            set
            {
                Set(() => WinChromeRadius, ref winChromeRadius, value);
            }
        }

        private Thickness winChromePadding = new Thickness(20);
        public Thickness WinChromePadding
        {
            get
            {
                return winChromePadding;
            }
            set
            {
                Set(() => WinChromePadding, ref winChromePadding, value);
            }
        }

        public ICommand CloseCommand { get; private set; }

        public SetDisplayViewModel()
        {
            CloseCommand = new RelayCommand(() =>
              {
                  CloseCommandImp();
              });

            // The window scan runs synchronously here, so building the view model includes a full
            // enumeration of windows.
            GetAllWindows();
            if (!AppSettings.IsWin10)
            {
                WinChromeRadius = new CornerRadius(12, 12, 0, 0);
                WinChromePadding = new Thickness(0);
            }
        }

        /// <summary>
        /// The base result is ignored and success is always reported.
        /// </summary>
        protected override bool OnOK()
        {
            base.OnOK();
            return true;
        }

        /// <summary>
        /// Example: checked rows with handles 100 (IsWow64), 200 and 300 give arg32 "100", arg64
        /// "200 300" and a handle list of [100, 200, 300], so the reported count is "3".
        /// </summary>
        private void CloseCommandImp()
        {
            try
            {
                List<IntPtr> winList = new List<IntPtr>();
                // When the source is empty, nothing is written, so the earlier arg strings and
                // DisPlayWindowInt keep their old values.
                if (windowsSource.Count > 0)
                {
                    string win32str = "";
                    string win64str = "";
                    foreach (WindowDisplay windowDisplay in windowsSource)
                    {
                        if (windowDisplay.IsSelected)
                        {
                            if (windowDisplay.IsWow64)
                            {
                                // A space is added only before the second and later handles, so
                                // the string has no leading or trailing separator.
                                win32str = win32str.Length > 0 ? win32str + " " + windowDisplay.Hwnd.ToString() : windowDisplay.Hwnd.ToString();
                            }
                            else
                            {
                                win64str = win64str.Length > 0 ? win64str + " " + windowDisplay.Hwnd.ToString() : windowDisplay.Hwnd.ToString();
                            }
                            winList.Add(windowDisplay.Hwnd);
                        }
                    }
                    App.arg32 = win32str;
                    App.arg64 = win64str;
                    UIRecOptions.Instance.DisPlayWindowInt = winList;
                    BehaviorStatistics.RealTimeSetDataNew("display_window_count", winList.Count.ToString());
                }
            }
            catch (Exception ex)
            {
                log.Error("SetDisplay Error：" + ex.ToString());
            }
            // This runs whether or not the write-back threw, so the dialog always closes.
            OnCancel(null);
        }

        public void GetAllWindows()
        {
            List<WindowInfo> winInfo = WindowEnumerator.FindAll();
            // If FindAll yields null or an empty list, the cache is left as it is and
            // WindowsSource stays empty.
            if (winInfo != null && winInfo.Count > 0)
            {
                List<IntPtr> winIntPtr = winInfo.Select(i => i.Hwnd).ToList();
                // Handles found now are compared with handles in the cached DisPlayWindowInfo list
                // in both directions.
                List<IntPtr> disWinIntPtr = UIRecOptions.Instance.DisPlayWindowInfo.Select(i => i.Hwnd).ToList();
                List<IntPtr> reduceWinIntPtr = new List<IntPtr>();

                // Cached handles that are no longer among the found windows count as stale.
                foreach (IntPtr wintemp in disWinIntPtr)
                {
                    if (!winIntPtr.Contains(wintemp))
                    {
                        reduceWinIntPtr.Add(wintemp);
                    }
                }
                if (reduceWinIntPtr.Count > 0)
                {
                    // The loop walks backwards so that RemoveAt does not shift entries still to be
                    // visited. It stops at index 1, so the entry at index 0 is kept even when it
                    // is stale.
                    for (int i = UIRecOptions.Instance.DisPlayWindowInfo.Count - 1; i >= 1; i--)
                    {
                        if (reduceWinIntPtr.Contains(UIRecOptions.Instance.DisPlayWindowInfo[i].Hwnd))
                        {
                            UIRecOptions.Instance.DisPlayWindowInfo.RemoveAt(i);
                        }
                    }
                }

                //更新回显的窗口信息
                reduceWinIntPtr.Clear();
                // The same list is reused for handles that were found now but are absent from the
                // cache. Only these have their properties fetched.
                foreach (IntPtr wintemp in winIntPtr)
                {
                    if (!disWinIntPtr.Contains(wintemp))
                    {
                        reduceWinIntPtr.Add(wintemp);
                    }
                }
                if (reduceWinIntPtr.Count > 0)
                {
                    WindowEnumerator.GetWindowProperties(reduceWinIntPtr);
                }

                // Rows are built from GetAllWindow's result, not from the FindAll list compared
                // above.
                winInfo = WindowEnumerator.GetAllWindow();

                for (int i = 0; i < winInfo.Count; i++)
                {
                    WindowInfo windowInfo = winInfo[i];
                    // Rows whose handle is already in DisPlayWindowInt start checked, which
                    // restores the previous selection.
                    if (UIRecOptions.Instance.DisPlayWindowInt.Contains(windowInfo.Hwnd))
                    {
                        WindowsSource.Add(new WindowDisplay() { Title = windowInfo.Title, ClassName = windowInfo.ClassName, Hwnd = windowInfo.Hwnd, IsSelected = true, IsWow64 = windowInfo.IsWow64 });
                    }
                    else
                    {
                        WindowsSource.Add(new WindowDisplay() { Title = windowInfo.Title, ClassName = windowInfo.ClassName, Hwnd = windowInfo.Hwnd, IsWow64 = windowInfo.IsWow64 });
                    }
                }
            }
        }
    }

    /// <summary>
    /// This is a plain row type. IsWow64 decides which of the two handle strings receives the
    /// handle on close, and none of its properties raise change notifications.
    /// </summary>
    public class WindowDisplay
    {
        public IntPtr Hwnd { get; set; }
        public String ClassName { get; set; }
        public String Title { get; set; }
        public bool IsSelected { get; set; }
        public bool IsWow64 { get; set; }
    }
}
