/*
 * Hosts the recorder's main WPF window and ties it to the shared MainWindowViewModel, account
 * events, system display events and the hotkey message hook. Startup runs in stages. The
 * constructor queues startup statistics, ends a start-page process and sets up popup alignment.
 * OnLoaded assigns the DataContext, hands window actions to the view model as delegates and
 * subscribes to account and language events. Content rendering then starts background device and
 * window enumeration, registers hotkeys and the WndProc hook, and marks the app as running.
 * Closing only hides the window unless the app is exiting or App.IsWPS is set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Interop;
using Zenvitor.Evviria;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Globals;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using Zenvitor.Utils.Record;
using Zenvitor.Utils.WinAPI;
using Microsoft.Win32;
using GalaSoft.MvvmLight;
using log4net;
using System.Diagnostics;
using Zenvitor.ScreenRecorderPro3.Views;
using System.IO;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3
{
    /// <summary>
    ///     Interaction logic for mainWindow.xaml
    /// </summary>
    public partial class MainWindow : DialogOwnerWindow, System.Windows.Forms.IWin32Window, IHideSelfOnSselectRegion
    {
        private readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(MainWindow));

        /// <summary>
        /// Assigned in the constructor, so it refers to the most recently constructed MainWindow.
        /// </summary>
        public static MainWindow Instance { get; private set; }

        /// <summary>
        /// Process id of a separate start-page process. The constructor kills it only when the
        /// value is nonzero and a matching process exists.
        /// </summary>
        public static int StartPageProcessID = 0;

        /// <summary>
        /// Resolved from the locator on every access rather than stored, so it always reflects
        /// ViewModelLocator.Instance.Main at that moment.
        /// </summary>
        private MainWindowViewModel MainVM => ViewModelLocator.Instance.Main;

        /// <summary>
        /// Private static field of SystemParameters, looked up by reflection. It is null when the
        /// field does not exist, and EnsureStandardPopupAlignment then does nothing.
        /// </summary>
        private readonly FieldInfo _menuDropAlignmentField;

        /// <summary>
        /// Starts as an empty lambda, so OnPreviewKeyDown can call it without a null check;
        /// pressing Escape does nothing until another component assigns it.
        /// </summary>
        public System.Action EscFullScreen = () => { };

        public static StartPageView StartPageWindow { get; set; }

        /// <summary>
        /// Resolved lazily on the first read and cached in the handle field, so later reads skip
        /// WindowExt.GetHandle.
        /// </summary>
        public IntPtr Handle
        {
            get
            {
                if (handle == IntPtr.Zero)
                {
                    handle = WindowExt.GetHandle(this);
                }
                return handle;
            }
        }

        private IntPtr handle = IntPtr.Zero;

        /// <summary>
        /// Holds whatever process matched StartPageProcessID at construction; it is null when none
        /// did.
        /// </summary>
        private Process MainProcess;

        public MainWindow()
        {
            InitializeComponent();
            Instance = this;
            Loaded += OnLoaded;
            ContentRendered += OnContentRendered;

            // Queued on the dispatcher, so it runs after the constructor returns. The OOM marker
            // file is checked twice: once to add the error count and again to delete it, so each
            // marker is reported only once. A failed delete is ignored and the marker is reported
            // again on the next start.
            Application.Current.Dispatcher.InvokeAsync(() =>
            {
                Dictionary<string, string> keyValuePairs = new Dictionary<string, string>();
                var time = DateTime.Now - App.StartExeTime;
                keyValuePairs.Add("system_start_time", time.TotalMilliseconds.ToString());
                keyValuePairs.Add("system_start_success_times", "1");

                //添加OOM记录
                if (File.Exists(AppSettings.OutOfMemorLogFile))
                {
                    keyValuePairs.Add("system_outofmemery_error_times", "1");
                }
                //添加屏幕数量
                keyValuePairs.Add("screen_count", MainVM.UIRecOptions.ScreenDevices.Length < 1 ? "1" : MainVM.UIRecOptions.ScreenDevices.Length.ToString());
                BehaviorStatistics.RealTimeSetDataNew(keyValuePairs);
                if (File.Exists(AppSettings.OutOfMemorLogFile))
                {
                    try { File.Delete(AppSettings.OutOfMemorLogFile); } catch { }
                }
            });
            MainProcess = Process.GetProcesses().FirstOrDefault(o => o.Id == StartPageProcessID);
            if (MainProcess != null && StartPageProcessID != 0)
            {
                MainProcess.Kill();
            }

            SystemEvents.DisplaySettingsChanged += DisplaySettingsChanged;

            // The field is looked up once here and reused on every StaticPropertyChanged event,
            // after the first correction is applied right away.
            _menuDropAlignmentField = typeof(SystemParameters).GetField("_menuDropAlignment",
                BindingFlags.NonPublic | BindingFlags.Static);
            EnsureStandardPopupAlignment();
            SystemParameters.StaticPropertyChanged +=
                SystemParameters_StaticPropertyChanged;

            // WPF rejects changes to AllowsTransparency after the window has been shown, so it
            // must be set here in the constructor. It is enabled only when AppSettings.IsWin10 is
            // false.
            if (!AppSettings.IsWin10)
            {
                this.AllowsTransparency = true;
            }
        }
        
        /// <summary>
        /// Runs before both content-rendered handlers. The window delegates must be handed to the
        /// view model before LoadLastRecord and UpdateMainLocation, which may call them.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            log.Info("Window loaded.");

            DataContext = MainVM;
            if (App.IsEvviria)
            {
                EvviriaModel.Initialize();
                UploadEvviriaData();
            }
            MainVM.CenterWindowToScreen = CenterWindowToScreen;
            MainVM.NeedMainWindowBeMask = NeedMainWindowBeMask;
            MainVM.ActivateWindow = ActivateMe;
            MainVM.CloseWindow = Close;
            MainVM.SetDisplay = SetDisplay;

            MainVM.LoadLastRecord();

            MainVM.PropertyChanged += OnMainVMPropertyChanged;
            AppSettings.PropertyChanged += OnAppSettingsPropertyChanged;

            MainVM.UpdateMainLocation();

            // When started with Windows, the window stays hidden and only the tray icon shows.
            // With App.IsWPS also set, the process exits immediately with code 1.
            if (App.StartedWithWindows)
            {
                Visibility = Visibility.Hidden;
                notifyIcon.Visibility = Visibility.Visible;
                if (App.IsWPS)
                {
                    Environment.Exit(1);
                }
            }
            
            SizeChanged += OnSizeChanged;

            MouseDown += OnWindowMouseDown;

            // SelectRegionHelper calls HideSelfOnSselectRegion and ShowSelfOnSselectRegion on this
            // observer. The observer is removed again in OnClosed.
            this.DisableMaxmizebox(true);
            this.DisableAltF4();
            SelectRegionHelper.AttachObserver(this);

            // Each account event is marshalled through Dispatcher.Invoke, so UpdateAccountShow
            // runs on the window's thread whichever thread raises the event.
            Account.PassportActivatedStatusChanged += () =>
            {
                Dispatcher.Invoke(() =>
                {
                    UpdateAccountShow();
                });
            };

            Account.PassportLoginedStatusChanged += () =>
            {
                Dispatcher.Invoke(() =>
                {
                    UpdateAccountShow();
                });
            };

            Account.AccountInfoChanged += () =>
            {
                Dispatcher.Invoke(() =>
                {
                    UpdateAccountShow();
                });
            };

            Localization.Localization.LanguageChanged += OnLanguageChanged;

            // Kept topmost while startup continues. The OnContentRendered override clears it again
            // in its finally block after hotkeys are set.
            Topmost = true;

            Dictionary<string, string> keyValuePairs2 = new Dictionary<string, string>();
            var time2 = DateTime.Now - App.StartExeTime;
            keyValuePairs2.Add("system_start_time_part_8", time2.TotalMilliseconds.ToString());
            keyValuePairs2.Add("type", "WindowLoaded");
            BehaviorStatistics.RealTimeUpdateBehaviorSimple(keyValuePairs2);
            
            MainVM.InitAvatar();
        }

        /// <summary>
        /// This is the ContentRendered event handler. The OnContentRendered override raises the
        /// event from its base call, so this whole method runs before the rest of that override.
        /// </summary>
        private void OnContentRendered(object sender, EventArgs e)
        {
            //先显示界面，等界面显示了再处理数据
            if (Account.UseNativeCommon)
            {
                CommUtilities.Native.Passport.Passport.UIInit(Handle, false);
                Account.InitLimites();
                if (!AppSettings.RecGuide)
                {
                    MainVM.PopPromoteWindow(0);
                }
            }

            // The start page is closed through its own Dispatcher, so the call runs on the thread
            // that owns that window.
            if (StartPageWindow != null)
            {
                StartPageWindow.Dispatcher.Invoke(() =>
                {
                    StartPageWindow.Close();
                });
            }

            Topmost = true;

            // Camera and audio setup run on the thread pool. Each then raises its UIRecOptions
            // event back on the UI thread, so listeners see the devices only after initialization
            // has finished.
            Task.Factory.StartNew(() =>
            {
                Rec.InitCamera();
                Application.Current.Dispatcher.Invoke(() =>
                {
                    UIRecOptions.Instance.RaiseEvent(nameof(UIRecOptions.InitCameras));
                });
            });

            Task.Factory.StartNew(() =>
            {
                Rec.InitAudio();
                Application.Current.Dispatcher.Invoke(() =>
                {
                    UIRecOptions.Instance.RaiseEvent(nameof(UIRecOptions.InitAudios));
                });
            });

            Task.Factory.StartNew(() =>
            {
                App.IsWow64 = GetOSBit() == 64;
            });

            // Process and window lists are gathered on a background thread and assigned to
            // UIRecOptions from there, without returning to the dispatcher.
            Task.Factory.StartNew(() =>
            {
                UIRecOptions.Process =  WindowEnumerator.GetProcess();
                UIRecOptions.Instance.DisPlayWindowInfo = WindowEnumerator.FindAll(null, true);
            });

            if (KeyboardGrabProcessHelper.GetKeyControllerType() != KeyboardGrabProcessHelper.ControllerType.None)
            {
                KeyboardGrabProcessHelper.OpenKeyboardGrab();
            }

            Dictionary<string, string> keyValuePairs2 = new Dictionary<string, string>();
            var time2 = DateTime.Now - App.StartExeTime;
            keyValuePairs2.Add("system_start_time_part_9", time2.TotalMilliseconds.ToString());
            keyValuePairs2.Add("type", "WindowContentRendered");
            BehaviorStatistics.RealTimeUpdateBehaviorSimple(keyValuePairs2);

            //界面显示了再允许用户操作，必须放在该处，父窗口定时器释放界面后才允许用户操作
            MainVM.OnContentRender();
            
        }

        /// <summary>
        /// Queries AddressWidth for each Win32_Processor through WMI and keeps the last value read.
        /// Any failure returns 32, including an empty result, where int.Parse("") throws. For
        /// example, a single processor reporting 64 returns 64.
        /// </summary>
        public static int GetOSBit()
        {
            try
            {
                string addressWidth = string.Empty;
                ConnectionOptions connection = new ConnectionOptions();
                ManagementScope scope = new ManagementScope("\\\\localhost", connection);
                ObjectQuery query = new ObjectQuery("select AddressWidth from Win32_Processor");
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query);
                foreach (ManagementObject m in searcher.Get())
                {
                    addressWidth = m["AddressWidth"].ToString();
                }
                return int.Parse(addressWidth);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return 32;
            }
        }

        protected override void OnContentRendered(EventArgs e)
        {
            // The base call raises ContentRendered, so the private OnContentRendered handler has
            // already run by the time the next line executes.
            base.OnContentRendered(e);

            if (!App.IsWPS && !App.IsEvviria && this.Visibility==Visibility.Visible)
            {
                // The mask covers the window while VipCountDown and the account refresh run. It is
                // only shown when the window is already visible and the build is neither WPS nor
                // Evviria.
                Masked = true;
                RegisterMgr.VipCountDown(null);
                UpdateAccountShow();
                Masked = false;
            }

            AppSettings.SaveMainWindowHandle(Handle);
            notifyIcon.Visibility = !App.IsWPS && !App.IsEvviria ? Visibility.Visible : Visibility.Collapsed;

            App.CheckUpdate(true);
            // The selected region and region mode are refreshed only when no recording type has
            // been set yet, that is, when it is still the enum's default value.
            if (RecordManager.RecordingType == default(RecordType))
            {
                MainVM?.RefreshState(ViewModelState.SelectedRegion); 
                MainVM?.RefreshState(ViewModelState.RegionMode);
            }
           
            // The try/finally always clears Topmost, even if hotkey registration throws, so the
            // window never stays stuck on top after startup.
            try
            {
                SetHotkeys();
            }
            finally
            {
                Topmost = false;
            }
            MainVM.CheckAutoRecord();
            if (AppSettings.RecAsycInit)
            {
                RecordModel.InitRecorderAsyc();
            }

            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.show, "mainpanel_show");

            // Broken-file recovery is checked only when recording is not set to start
            // automatically on launch.
            if (!AppSettings.RecRecordOnStart)
            {
                MainVM.CheckBrokenFile();
            }

            // Marks the app as running and saves the setting only after all the startup steps
            // above have finished.
            AppSettings.IsRunning = true;
            AppSettings.SaveConfig();
        }

        /// <summary>
        /// 设置录屏时窗口是否被排除在外
        /// </summary>
        /// <param name="visibility"></param>
        public void SetDisplay(bool visibility)
        {
            // The IsMainWindowSetDisplay flag changes only when WindowHelper reports success, and
            // it then takes the requested value. On failure the previous flag is kept.
            if (WindowHelper.IsWindowSetDisplay(WindowExt.GetHandle(this), visibility))
            {
                if (visibility)
                {
                    UIRecOptions.IsMainWindowSetDisplay = true;
                }
                else
                {
                    UIRecOptions.IsMainWindowSetDisplay = false;
                }
            }
        }

        // adjust main window to stand on screen totally
        private void OnSizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Both conditions must hold: the list is visible and the window is in the normal
            // state. When the new bottom edge passes the working area, Top moves up. For example,
            // with a working area from 0 to 1040, Top at 600 and a new height of 500, the bottom
            // would be 1100, so Top becomes 540. A height of 1200 gives -160, which is clamped to
            // 0. The move is deferred through BeginInvoke so it happens after the current size
            // change.
            if (MainVM.ListVisibility == Visibility.Visible)
            if(WindowState==WindowState.Normal)
            {
                var screenBound = ScreenHelper.GetHandleInsideScreenWorkingArea(WindowExt.GetHandle(this)).ToDeviceIndependent();
                if (Top + e.NewSize.Height > screenBound.Bottom)
                {
                    var topValue = screenBound.Bottom - e.NewSize.Height;
                    if (topValue < screenBound.Top)
                    {
                        topValue = screenBound.Top;
                    }
                    Dispatcher.BeginInvoke((Action<double>) (t => Top = t), topValue);
                }
            }
        }

        private void OnWindowMouseDown(object sender, MouseButtonEventArgs e)
        {
            // Clicking empty window space clears keyboard focus from any control and gives focus
            // to the window itself.
            Keyboard.ClearFocus();
            Focus();
        }

        /// <summary>
        /// Reports processor and memory details to the statistics service at most once, guarded by
        /// the persisted DealedComputerInfo flag. A WMI or performance-info failure leaves that
        /// value as an empty string instead of stopping the report.
        /// </summary>
        public void DealBasicInfos()
        {
            if (AppSettings.DealedComputerInfo)
            {
                return;
            }

            string coreNum = "";
            string processNum = "";
            try
            {
                ManagementClass mc = new ManagementClass("Win32_Processor");
                using (ManagementObjectCollection moc = mc.GetInstances())
                {
                    // Only the first Win32_Processor instance is read, so on machines with several
                    // sockets the counts cover one processor.
                    ManagementBaseObject first = moc?.OfType<ManagementBaseObject>().FirstOrDefault();
                    if (first != null)
                    {
                        processNum = first["NumberOfLogicalProcessors"].ToString();
                        coreNum = first["NumberOfCores"].ToString();
                    }
                }
            }
            catch
            {
            }

            string phyAvaStr = "";
            string phyTotalStr = "";
            try
            {
                PsAPI.PerformanceInformation performanceInformation = new PsAPI.PerformanceInformation();
                PsAPI.GetPerformanceInfo(out performanceInformation, Marshal.SizeOf(performanceInformation));
                // Memory values are page counts multiplied by the page size to give bytes. They
                // are then divided by 2^30 and rounded to three decimals. For example, 4,194,304
                // pages of 4096 bytes is 17,179,869,184 bytes, reported as "16".
                long phyAva = performanceInformation.PhysicalAvailable.ToInt64() * performanceInformation.PageSize.ToInt64();// 获取可用物理内存
                long phyTotal = performanceInformation.PhysicalTotal.ToInt64() * performanceInformation.PageSize.ToInt64(); // 获取全部物理内存
                phyAvaStr = Math.Round(phyAva / 1073741824.0, 3).ToString();
                phyTotalStr = Math.Round(phyTotal / 1073741824.0, 3).ToString();
            }
            catch { }

            BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>()
            {
                { "numberOfLogicalProcessors",processNum },
                { "numberOfCores",coreNum },
                { "memoryTotal",phyTotalStr },
                { "memoryAvailable",phyAvaStr },
            });
            log.InfoFormat(@"ComputerInfo NumberOfLogicalProcessors:" + processNum + ",NumberOfCores:" + coreNum + ",MemoryTotal:" + phyTotalStr + ",MemoryAvailable:" + phyAvaStr);
            AppSettings.DealedComputerInfo = true;
        }

        // Windows Taskbar in Wnidow 10 occurs in error situations, which makes us unable to select our options in the same place as before
        // this is the root cause.
        // It seems to a bug of wpf.
        // We avoid the issue by set the parameter _menuDropAlignment into its default value.
        private void SystemParameters_StaticPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            EnsureStandardPopupAlignment();
        }

        // specifically used to set menudropalignment field for wpf in order to fix a bug of window 10
        private void EnsureStandardPopupAlignment()
        {
            // Resets the alignment only when SystemParameters currently reports MenuDropAlignment
            // as true. The write goes straight to the static field (target null), and it is
            // skipped when reflection did not find the field.
            if (SystemParameters.MenuDropAlignment)
            {
                if (_menuDropAlignmentField != null)
                {
                    _menuDropAlignmentField.SetValue(null, false);
                }
            }
        }

        public void HideSelfOnSselectRegion()
        {
            Visibility = Visibility.Hidden;
        }

        public void ShowSelfOnSselectRegion()
        {
            Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Uses Dispatcher.Invoke so it can be called from any thread; the screen bounds are always
        /// read on the window's thread.
        /// </summary>
        public System.Drawing.Rectangle CurrentScreenBound()
        {
            System.Drawing.Rectangle bound = new System.Drawing.Rectangle();
            Dispatcher.Invoke(() =>
            {
                bound = new WindowInteropHelper(this).Handle.GetHandleInsideScreenBounds(false);
            });
            return bound;
        }

        /// <summary>
        /// Centres the window on the screen that contains it, after converting the screen bounds to
        /// device-independent units. For example, if the converted X is 1920, the width is 1920 and
        /// the window is 934 wide, Left becomes 1920 + 493 = 2413.
        /// </summary>
        private void CenterWindowToScreen()
        {
            var bound = new WindowInteropHelper(this).Handle.GetHandleInsideScreenBounds(false);
            int screenX = bound.X.ToDeviceIndependent();
            int screenY = bound.Y.ToDeviceIndependent();
            int screenWidth = bound.Width.ToDeviceIndependent();
            int screenHeight = bound.Height.ToDeviceIndependent();

            Left = screenX + (screenWidth - Width) / 2;
            Top = screenY + (screenHeight - Height) / 2;
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                var point = e.GetPosition(totalGrid);
                // Dragging starts only for left presses above y = 134 in totalGrid coordinates;
                // presses lower in the window fall through to normal handling.
                if (point.Y < 134)
                {
                    DragMove();
                }
            }
        }

        /// <summary>
        /// Unless App.Exiting or App.IsWPS is set, closing is cancelled and the window is only
        /// hidden. Full cleanup runs only when the close proceeds and no Closing handler raised by
        /// the base call has cancelled it.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            base.OnClosing(e);
            if (!App.Exiting && !App.IsWPS)
            {
                Visibility = Visibility.Hidden;
                e.Cancel = true;
            }
            else if (!e.Cancel)
            {
                CloseSomething();
                MainVM.RecRegin.Close();
                notifyIcon.Visibility = Visibility.Collapsed;
                notifyIconMenu.Visibility = Visibility.Collapsed;
                // The tray icon is hidden and disposed before the exit statistics are saved and
                // the view model is told the window is exiting.
                notifyIcon.Dispose();
                Visibility = Visibility.Hidden;
                BehaviorStatistics.RealTimeSetDataNew("system_exit_times", "1");
                BehaviorStatistics.SaveStatisticsNew();

                MainVM.OnWindowExiting();
            }
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            log.InfoFormat("MainWindow OnClosed.");
            // Detaches the observer that OnLoaded attached, so SelectRegionHelper no longer calls
            // this window once it is closed.
            SelectRegionHelper.UnattachObserver(this);
        }

        private void CloseSomething()
        {
            UIRecOptions.Instance.IsInSpotLight = false;
            UIRecOptions.Instance.Editing = false;
        }

        /// <summary>
        /// BuyText shows Renew only for a logged-in account with fewer than 3 VIP days left; for
        /// example, 2 days gives Renew and 3 days gives OrderNow. Here AccountText depends only on
        /// the login state.
        /// </summary>
        private void OnLanguageChanged()
        {
            MainVM.BuyText = (Account.IsLogged && Account.VIPDaysLeft < 3)
                ? Localization.Localization.Get("Renew")
                : Localization.Localization.Get("OrderNow");
            MainVM.AccountText = Account.IsLogged
                ? Localization.Localization.Get("Account")
                : Localization.Localization.Get("LogIn");

            MainVM.IsChineseLang = Localization.Localization.Instance.IsCHS;
        }

        private void OnMainVMPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "WindowTopmost")
            {
                Topmost = MainVM.WindowTopmost;
            }
        }

        private void OnAppSettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "RecDisplay")
            {
                if (UIRecOptions.Instance.IsRecording)
                {
                    WindowHelper.IsWindowSetDisplay(this.handle,true);
                }
            }

        }

        /// <summary>
        /// Recomputes the account-related view-model text and flags after any account event. Unlike
        /// OnLanguageChanged, AccountText also shows Account when AppSettings.PackageType is "2",
        /// even while logged out.
        /// </summary>
        private void UpdateAccountShow()
        {
            MainVM.ShowOrder = !AppSettings.IsActivationCodePage && RegisterMgr.ShowOrderIcon();
            MainVM.ShowActive = AppSettings.IsActivationCodePage && !Account.IsActived;
            MainVM.BuyText = (Account.IsLogged && Account.VIPDaysLeft < 3)
                ? Localization.Localization.Get("Renew")
                : Localization.Localization.Get("OrderNow");
            MainVM.AccountText = (Account.IsLogged || AppSettings.PackageType == "2")
                ? Localization.Localization.Get("Account")
                : Localization.Localization.Get("LogIn");
            // When a trial save dialog is pending and the account is now activated, the save
            // action is raised again.
            if (UIRecOptions.TrialSaveFileDialogShow && Account.IsActived)
            {
                UIRecOptions.Instance.RaiseEvent(nameof(UIRecOptions.SaveFileAction));
            }

            // Resetting PurchaseSource to MainWindow means the renewal-success statistic is
            // recorded only once for each renew action.
            if (Account.IsActived && Account.PurchaseSource == PurchaseSource.RenewAction)
            {
                Account.PurchaseSource = PurchaseSource.MainWindow;
                //ga20220311 通过在main中续费，且续费成功
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_renew_buysuccess_video", "1");
            }
        }

        /// <summary>
        /// This hook is installed by SetHotkeys, and only when the DataContext implements
        /// IHotkeySetter. Copy-data messages are checked first, so they never reach HotkeyManager.
        /// The method always returns IntPtr.Zero, and handled is set only when a hotkey consumed
        /// the message.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            // Another process sends the payload as a UTF-16 string, and any
            // message starting with SHOW_MAIN_WINDOW brings this window forward. Other copy-data
            // text is only logged.
            if (msg == Win32.WM_COPYDATA)
            {
                var copyDataStruct = (CopyDataStruct)Marshal.PtrToStructure(lParam, typeof(CopyDataStruct));
                var message = Marshal.PtrToStringUni(copyDataStruct.lpData);
                log.InfoFormat("WndProc Message : {0}", message);

                if (message.StartsWith("SHOW_MAIN_WINDOW"))
                {
                    ActivateMe();
                }
            }
            else if (AppSettings.HotkeyEnabled)
            {
                if (HotkeyManager.HandleMessages(msg, wParam))
                {
                    handled = true;
                }
            }

            return IntPtr.Zero;
        }

        /// <summary>
        /// Returns without doing anything while the editor is active. Otherwise it shows the window
        /// on the UI thread, unless the app is exiting.
        /// </summary>
        private void ActivateMe()
        {
            //如果打开了编辑器，就不再打开主窗口
            if (LightEditorOperate.HasActived())
                return;

            Application.Current.Dispatcher.Invoke(new Action(delegate
            {
                if (!App.Exiting)
                {
                    Visibility = Visibility.Visible;
                    WindowState = WindowState.Normal;

                    //显示camera倒计时
                    if (AppSettings.RecordingType == 2 && !CameraRecordingViewModel.Instance.IsOnClose)
                    {
                        CameraRecordingViewModel.Instance.ActiveWindow?.Invoke();
                    }
                    else if(UIRecOptions.FullScreenAppHandle == IntPtr.Zero || !Account.IsActived)
                    {
                        Activate();
                    }
                }
            }));
        }

        /// <summary>
        /// Hotkeys are updated with the first argument false when started with Windows. The WndProc
        /// hook is added only when the window has an HwndSource.
        /// </summary>
        private void SetHotkeys()
        {
            if (DataContext is IHotkeySetter hotkeySettable)
            {
                hotkeySettable.HotkeyWindowHandle = Handle;
                hotkeySettable.UpdateHotkeys(!App.StartedWithWindows, false);

                var handleSource = PresentationSource.FromVisual(this) as HwndSource;
                handleSource?.AddHook(WndProc);
            }
        }

        private void NeedMainWindowBeMask(bool needMask)
        {
            Masked = needMask;
        }

        /// <summary>
        /// Any press hides the tip mask and records the tip as shown. A left press inside the
        /// 32-by-32 area from (576,124) to (608,156) in tipMask coordinates also collapses the
        /// list.
        /// </summary>
        private void tipMask_MouseDown(object sender, MouseButtonEventArgs e)
        {
            tipMask.Visibility = Visibility.Collapsed;
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                var p = e.GetPosition(tipMask);
                if (p.X >= 576 && p.Y >= 124 && p.X <= 608 && p.Y <= 156)
                {
                    MainVM.ListVisibility = Visibility.Collapsed;
                }
            }

            AppSettings.ShowedListTip = true;
            AppSettings.SaveConfig();
        }
        private void tipRecordMask_MouseDown(object sender, MouseButtonEventArgs e)
        {
            AppSettings.ShowedRecordTip = true;
            AppSettings.SaveConfig();
        }

        private void btnButton_Click(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Builds a pipe-separated argument string in this order: AppType, uuid, version,
        /// "EvviriaREC", ticket, version. It then starts the helper executable from the base
        /// directory. An empty userId gives ticket "0". A null UserInfo gives a null ticket, which
        /// string.Format writes as empty text. Any exception is only logged.
        /// </summary>
        private void UploadEvviriaData()
        {
            try
            {
                Ini ini = new Ini(AppDomain.CurrentDomain.BaseDirectory + "Config.ini");
                var uuid = ini.Get("Config", "uuid", "");
                var ticket = EvviriaModel.UserInfo?.userId == "" ? "0" : EvviriaModel.UserInfo?.userId;
                var param = string.Format("101|100001|{4}|{0}|{1}|{2}|{3}|{1}", uuid, App.VersionEntirely, "EvviriaREC", ticket, AppSettings.AppType);
                Process.Start(AppDomain.CurrentDomain.BaseDirectory + "EvviriaDriveDS.exe", param);
            }
            catch (Exception e)
            {
                log.ErrorFormat("UploadEvviriaData: {0}.", e.Message);
            }
        }

        /// <summary>
        /// While the window is visible, it resets the width and startup location. Otherwise it
        /// reactivates the camera dialog only if one is currently showing. Exceptions are logged
        /// and not rethrown, so a failure does not escape the SystemEvents callback.
        /// </summary>
        private void DisplaySettingsChanged(object sender, EventArgs e)
        {
            try
            {
                if (MainVM.WindowVisibility == Visibility.Visible)
                {
                    MainVM.WindowWidth = 934;
                    WindowStartupLocation = WindowStartupLocation.CenterOwner;
                }
                else
                {
                    if (CameraRecordingViewModel.Instance != null && 
                        CameraRecordingViewModel.Instance.ShowingDialogWindow != IntPtr.Zero)
                    {
                        CameraRecordingViewModel.Instance.ActiveWindow?.Invoke();
                    }
                }
            }
            catch (Exception exception)
            {
                log.ErrorFormat("DisplaySettingsChanged :{0}", exception.ToString());
            }
        }

        /// <summary>
        /// Packs the message arguments into an EvviriaDLL.MSG with zero time and point, copies it
        /// into unmanaged memory from AllocHGlobal, and passes that pointer to
        /// EvviriaModel.PreTranslateMessage.
        /// </summary>
        private void SendMessage(IntPtr hwnd, int ms, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            EvviriaDLL.MSG msg = new EvviriaDLL.MSG();
            msg.message = (uint)ms;
            msg.hwnd = hwnd;
            msg.wParam = wParam;
            msg.lParam = lParam;
            msg.time = 0;
            msg.pt.x = 0;
            msg.pt.y = 0;

            IntPtr m = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(EvviriaDLL.MSG)));
            Marshal.StructureToPtr(msg, m, true);
            EvviriaModel.PreTranslateMessage(m);        
        }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);

            if (e.Key == Key.Escape)
            {
                EscFullScreen();
            }
        }
    }
}
