/*
 * Backs the main recorder window. It holds the bindable window geometry, visibility, branding and
 * account state, exposes the commands the view binds to, and reacts to static events from
 * RecordManager, ScreenshotModel, UIRecOptions, the account layer and localization. Recording
 * events are marshalled onto the UI dispatcher and then drive window visibility, topmost state,
 * the tray-icon timer and the floating toolbar. The view wires itself in through the public Action
 * fields and HotkeyWindowHandle; UpdateHotkeys registers nothing until that handle is set. Setting
 * WindowState, WindowVisibility or ShowToolComponent also runs this class's own PropertyChanged
 * handler, so those setters have side effects beyond the binding.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.Net.Upload;
using Zenvitor.ScreenRecorderPro3.Globals;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Recording;
using Zenvitor.Utils.Record;
using Microsoft.Win32;
using MvvmDialogs;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using System.Xml.Linq;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// The constructor subscribes to several static events and assigns
    /// RecordManager.RecErrorMessageHander. Because nothing here unsubscribes, a constructed
    /// instance stays reachable from those static members. It then keeps reacting to recording
    /// state for as long as the process runs.
    /// </summary>
    class MainWindowViewModel : GalaSoft.MvvmLight.ViewModelBase, IHotkeySetter
    {
        ILog log = LogManager.GetLogger(typeof(MainWindowViewModel));

        public MainRecControlViewModel MainRecControl { get; private set; }

        public MainListViewModel MainList { get; private set; }

        public RecRegionViewModel RecRegin { get; private set; }

        public ToolComponentViewModel ToolComponentVM { get; private set; }

        public AIToolComponentViewModel AIToolComponentVM { get; private set; }


        /// <summary>
        /// Filled in by the view so the view model can act on the real window. ActivateWindow,
        /// NeedMainWindowBeMask and SetDisplay are null-checked before each call. CloseWindow is
        /// invoked directly in the exit paths and in CancelRecordingForExit, so it must be assigned
        /// before any exit command runs.
        /// </summary>
        public Action ActivateWindow;

        public Action CloseWindow;

        public Action CenterWindowToScreen;

        public Action<bool> NeedMainWindowBeMask;

        /// <summary>
        /// Called with false when the window is hidden during a recording and with true when it is
        /// made visible during one, as decided in the WindowVisibility setter.
        /// </summary>
        public Action<bool> SetDisplay;


        public LangInfoEx[] LangItems { get { return Localization.Localization.Instance.LangInfos; } }

        /// <summary>
        /// Initial width and height in device-independent units, smaller when App.IsWPS is set.
        /// They seed windowWidth and windowHeight. UpdateMainWindowLocation and
        /// OnLoadLastRecordSettingCutom read the current values back to size the bar.
        /// </summary>
        public static readonly int DefaultWindowWidth = App.IsWPS ? 934 : 1050;

        public static readonly int DefaultWindowHeight = App.IsWPS ? 250 : 300;

        /// <summary>
        /// Stays at 12 on all corners until ShowToolComponent turns true. OnPropertyChanged then
        /// squares off the bottom corners so the tool panel can attach below.
        /// </summary>
        private CornerRadius winBottomRadius = new CornerRadius(12);
        public CornerRadius WinBottomRadius { get { return winBottomRadius; } set { Set(nameof(WinBottomRadius), ref winBottomRadius, value); } }

        /// <summary>
        /// These chrome defaults suit the Windows 10 path. The constructor replaces them with a
        /// rounded chrome and zero paddings when AppSettings.IsWin10 is false.
        /// </summary>
        private CornerRadius winChromeRadius = new CornerRadius(0);
        public CornerRadius WinChromeRadius { get { return winChromeRadius; } set { Set(nameof(WinChromeRadius), ref winChromeRadius, value); } }

        private Thickness winChromePadding = new Thickness(20);
        public Thickness WinChromePadding { get { return winChromePadding; } set { Set(nameof(WinChromePadding), ref winChromePadding, value); } }

        private Thickness winComponentPadding = new Thickness(20, -20, 20, 20);
        public Thickness WinComponentPadding { get { return winComponentPadding; } set { Set(nameof(WinComponentPadding), ref winComponentPadding, value); } }

        /// <summary>
        /// Read once when the instance is built. OnLanguageChanged only refreshes the app name, so
        /// nothing in this class updates this flag after construction.
        /// </summary>
        private bool isChineseLang = Localization.Localization.Instance.IsCHS;
        public bool IsChineseLang { get { return isChineseLang; } set { Set(nameof(IsChineseLang), ref isChineseLang, value); } }

        public FloatDialogViewModel Float { get { return ViewModelLocator.Instance.Float; } }

        public UIRecOptions UIRecOptions { get { return UIRecOptions.Instance; } }

        public IntPtr HotkeyWindowHandle { get; set; }

        private Visibility listVisibility = Visibility.Collapsed;
        public Visibility ListVisibility { get { return listVisibility; } set { Set(nameof(ListVisibility), ref listVisibility, value); } }

        private Visibility listTipVisibility = Visibility.Collapsed;
        public Visibility ListTipVisibility { get { return listTipVisibility; } set { Set(nameof(ListTipVisibility), ref listTipVisibility, value); } }

        private Visibility recordTipVisibility = Visibility.Collapsed;

        /// <summary>
        /// Static, so it is shared by every instance. OnRecordManagerPostRec sets it from each
        /// recording that ended without error and was not an automatic cut.
        /// </summary>
        public static RecordAVFile LastRecordFile { get; set; }

        /// <summary>
        /// Builds a fresh array on every read. It copies SizeInfo.KnowSizes and adds two null
        /// entries at fixed positions. List.Insert throws when the index exceeds Count, so
        /// KnowSizes needs at least 11 entries.
        /// </summary>
        public SizeInfo[] AroundMouseItems
        {
            get
            {
                List<SizeInfo> items = new List<SizeInfo>();
                items.AddRange(SizeInfo.KnowSizes);
                // Inserting at 11 before inserting at 3 keeps the first null right before the
                // original twelfth item. The second insert then shifts it, so the nulls end up at
                // indexes 3 and 12. With 14 known sizes the result has 16 entries.
                items.Insert(11, null);
                items.Insert(3, null);
                return items.ToArray();
            }
        }
        public Visibility RecordTipVisibility { get { return recordTipVisibility; } set { Set(nameof(RecordTipVisibility), ref recordTipVisibility, value); } }

        private WindowState windowState = WindowState.Normal;
        public WindowState WindowState { get { return windowState; } set { Set(nameof(WindowState), ref windowState, value); } }

        private Visibility windowVisibility = Visibility.Hidden;
        /// <summary>
        /// Setting this property does more than store the value. It may hide or show the recording
        /// display through SetDisplay. Through OnPropertyChanged it also triggers
        /// OnWindowVisibilityChanged, which manages the floating toolbar, deferred repositioning
        /// and the promotion popup.
        /// </summary>
        public Visibility WindowVisibility
        {
            get
            {
                return windowVisibility;
            }

            set
            {
                // While the camera recording type is active, the window is forced to Hidden
                // whatever value was requested. During a recording the display is switched off
                // first.
                if (RecordManager.RecordingType == RecordType.Camera)
                {
                    if (UIRecOptions.Instance.IsRecording &&
                        SetDisplay != null)
                    {
                        SetDisplay(false);
                    }
                    Set(nameof(WindowVisibility), ref windowVisibility, Visibility.Hidden);
                }
                else
                {
                    // For other types only a non-Visible value hides the display, and only while a
                    // recording is running. The requested value is then stored.
                    if (value != Visibility.Visible &&
                        UIRecOptions.Instance.IsRecording &&
                        SetDisplay != null)
                    {
                        SetDisplay(false);
                    }
                    Set(nameof(WindowVisibility), ref windowVisibility, value);
                }

                // This check runs after either branch and uses the requested value, not the stored
                // one. In camera mode, asking for Visible during a recording therefore calls
                // SetDisplay(true) even though the window itself stayed Hidden.
                if (value == Visibility.Visible &&
                    UIRecOptions.Instance.IsRecording &&
                    SetDisplay != null)
                {
                    SetDisplay(true);
                }
            }
        }

        private double windowLeft = 0;
        public double WindowLeft { get { return windowLeft; } set { Set(nameof(WindowLeft), ref windowLeft, value); } }

        private double windowTop = 0;
        public double WindowTop { get { return windowTop; } set { Set(nameof(WindowTop), ref windowTop, value); } }

        private double windowWidth = DefaultWindowWidth;
        public double WindowWidth { get { return windowWidth; } set { Set(nameof(WindowWidth), ref windowWidth, value); } }

        private double windowHeight = DefaultWindowHeight;
        public double WindowHeight { get { return windowHeight; } set { Set(nameof(WindowHeight), ref windowHeight, value); } }

        /// <summary>
        /// RefreshState("WindowTitle") recomputes this with the same rule.
        /// </summary>
        private string windowTitle = App.IsWPS ? "屏幕录制" : App.Name;
        public string WindowTitle { get { return windowTitle; } set { Set(nameof(WindowTitle), ref windowTitle, value); } }

        public string NotifyIconToolTipText { get { return App.Name; } }

        private bool windowTopmost = false;
        public bool WindowTopmost { get { return windowTopmost; } set { Set(nameof(WindowTopmost), ref windowTopmost, value); } }

        public bool ShowForWPS { get { return App.IsWPS; } }

        private bool menuPopupIsOpen = false;
        public bool MenuPopupIsOpen { get { return menuPopupIsOpen; } set { Set(nameof(MenuPopupIsOpen), ref menuPopupIsOpen, value); } }

        public bool ShowMessage { get { return !App.IsWPS; } }

        public bool ShowMessageCount { get { return ShowMessage && NewMessageCount > 0; } }

        public bool ShowAccount { get { return !App.IsWPS && !App.IsEvviria; } }

        public bool UseNativeCommon { get { return Account.UseNativeCommon; } }

        private bool showAccountAlert = false;
        /// <summary>
        /// The getter masks the stored flag with ShowAccount. An alert raised by
        /// Account.PassportWillExpire therefore never shows in builds where the account button is
        /// hidden.
        /// </summary>
        public bool ShowAccountAlert { get { return showAccountAlert && ShowAccount; } set { Set(nameof(ShowAccountAlert), ref showAccountAlert, value); } }

        private bool showOrder = false;
        /// <summary>
        /// App.IsEvviria forces true regardless of the stored flag, and App.IsWPS forces the stored
        /// flag off. The setter raises a change with the stored value, but the getter always
        /// recomputes from the flags. ShowActive below follows the same rule.
        /// </summary>
        public bool ShowOrder { get { return (showOrder && !App.IsWPS) || App.IsEvviria; } set { Set(nameof(ShowOrder), ref showOrder, value); } }

        private bool showActive = false;
        public bool ShowActive { get { return (showActive && !App.IsWPS) || App.IsEvviria; } set { Set(nameof(ShowActive), ref showActive, value); } }

        private bool isRecRecording = false;
        public bool IsRecRecording { get { return isRecRecording; } set { Set(nameof(IsRecRecording), ref isRecRecording, value); } }

        private bool isRecPaused = false;
        public bool IsRecPaused { get { return isRecPaused; } set { Set(nameof(IsRecPaused), ref isRecPaused, value); } }

        private string buyText = App.IsEvviria ? Localization.Localization.Get("OrderNow") : "";
        public string BuyText { get { return buyText; } set { Set(nameof(BuyText), ref buyText, value); } }

        private string accountText = "";
        public string AccountText { get { return accountText; } set { Set(nameof(AccountText), ref accountText, value); } }

        private string evviriaAccountText = Localization.Localization.Get("Activate");
        public string EvviriaAccountText { get { return evviriaAccountText; } set { Set(nameof(EvviriaAccountText), ref evviriaAccountText, value); } }

        private string appName = "";
        public string AppName { get { return appName; } set { Set(nameof(AppName), ref appName, value); } }

        /// <summary>
        /// Returns an empty string unless App.IsEvviria is set. RenewCommandImpl reads it only
        /// inside that variant.
        /// </summary>
        public string EvviriaBuyParm
        {
            get
            {
                if (App.IsEvviria)
                {
                    return BehaviorStatistics.GetEvviriaBuyParam();
                }
                return "";
            }
        }

        private bool isSubmenuOpen = false;
        /// <summary>
        /// Only opening the submenu is counted in BehaviorStatistics. Closing it just updates the
        /// stored value.
        /// </summary>
        public bool IsSubmenuOpen
        {
            get
            {
                return isSubmenuOpen;
            }

            set
            {
                if (value)
                {
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_more_at_top_menu_bar");
                }
                Set(nameof(IsSubmenuOpen), ref isSubmenuOpen, value);
            }
        }

        /// <summary>
        /// Chosen once at construction from App.IsGame. Changing game mode later does not refresh
        /// it here.
        /// </summary>
        private string recGuideTitle = App.IsGame ? Localization.Localization.Get("RecordGame") : Localization.Localization.Get("RecordScreen");
        public string RecGuideTitle { get { return recGuideTitle; } set { Set(nameof(RecGuideTitle), ref recGuideTitle, value); } }

        private int newMessageCount = 0;
        public int NewMessageCount { get { return newMessageCount; } set { Set(nameof(NewMessageCount), ref newMessageCount, value); } }

        private bool masked = false;
        public bool Masked { get { return masked; } set { Set(nameof(Masked), ref masked, value); } }

        /// <summary>
        /// An initial copy of RecordManager.RecordingType. OnRecordingTypeChanged keeps it in sync
        /// after that.
        /// </summary>
        private RecordType recordingTypeShow = RecordManager.RecordingType;
        public RecordType RecordingTypeShow { get { return recordingTypeShow; } set { Set(nameof(RecordingTypeShow), ref recordingTypeShow, value); } }

        private bool showToolComponent = false;
        public bool ShowToolComponent { get { return showToolComponent; } set { Set(nameof(ShowToolComponent), ref showToolComponent, value); } }

        /// <summary>
        /// Needs a non-CN build and more than one language. With a single entry in LangItems the
        /// selector stays disabled.
        /// </summary>
        public bool CanChangeLanguage { get { return !App.IsCnVersion && LangItems.Length > 1; } }

        /// <summary>
        /// Incremented on each timer tick and reset to zero in StopNotifyIconTimer. The icon choice
        /// in UpdateNotifyIcon depends only on the recording and pause state.
        /// </summary>
        private int notifyIconTimerTickCount = 0;
        private System.Timers.Timer notifyIconTimer = null;

        /// <summary>
        /// Set between OnPreScreenshot and OnPostScreenshot. It keeps the screenshot's own hiding
        /// of the window from popping up the floating toolbar in OnWindowVisibilityChanged.
        /// </summary>
        private bool suspendFloatAutoShow = false;
        /// <summary>
        /// Set when UpdateMainWindowLocation runs while the window is not visible. The move is then
        /// replayed once the window becomes Visible.
        /// </summary>
        private bool isUpdateMainWindowLocation = false;
        private Visibility visibilityBeforeScreenshot = Visibility.Visible;

        /// <summary>
        /// These are the default tray icons. The static constructor may replace them, which is
        /// allowed for static readonly fields inside a static constructor.
        /// </summary>
        static readonly ImageSource notifyIconNormal = new BitmapImage(new Uri("pack://application:,,,/Icons/priveVelLight.ico"));
        static readonly ImageSource notifyIconRecording = new BitmapImage(new Uri("pack://application:,,,/Icons/recording.ico"));
        static readonly ImageSource notifyIconPaused = new BitmapImage(new Uri("pack://application:,,,/Icons/paused.ico"));
        /// <summary>
        /// An instance field initializer runs after the static constructor has finished. Each
        /// instance therefore starts from the variant-specific normal icon when one was chosen.
        /// </summary>
        private ImageSource notifyIconSource = notifyIconNormal;
        public ImageSource NotifyIconSource { get { return notifyIconSource; } set { Set(nameof(NotifyIconSource), ref notifyIconSource, value); } }

        static readonly ImageSource defaultLogo;

        /// <summary>
        /// Field initializers run before this body, so the three icon fields already hold the
        /// default pack icons here. defaultLogo comes from the SVG helper. When App.IsVelreDex is
        /// set, the logo and all three tray icons are replaced, and one bitmap serves as both logo
        /// and normal icon.
        /// </summary>
        static MainWindowViewModel()
        {
            defaultLogo = ImageResFileHelper.GetSvgImage("screenRecorderPro3");
            if (App.IsVelreDex)
            {
                var bitmap = new BitmapImage(new Uri("pack://application:,,,/Icons/velredex_screen_recorder.ico"));
                defaultLogo = bitmap;
                notifyIconNormal = bitmap;
                notifyIconRecording = new BitmapImage(new Uri("pack://application:,,,/Icons/velredex_recording.ico"));
                notifyIconPaused = new BitmapImage(new Uri("pack://application:,,,/Icons/velredex_paused.ico"));
            }
        }

        public ImageSource WinLogo { get { return defaultLogo; } }

        private ImageSource promotionImage = ImageResFileHelper.GetSvgImage("promotion");
        public ImageSource PromotionImage { get { return promotionImage; } set { Set(nameof(PromotionImage), ref promotionImage, value); } }

        /// <summary>
        /// Filled by SetAppName from the fetched promotion info. It stays empty when none is
        /// returned.
        /// </summary>
        private string promotionImageUrl = "";
        public string PromotionImageUrl { get { return promotionImageUrl; } set { Set(nameof(PromotionImageUrl), ref promotionImageUrl, value); } }

        private double promotionBorderWidth = 90;
        public double PromotionBorderWidth { get { return promotionBorderWidth; } set { Set(nameof(PromotionBorderWidth), ref promotionBorderWidth, value); } }

        /// <summary>
        /// SetAppName sets this to 20 when a promotion image URL exists and to 0 when none does. A
        /// height of 0 collapses the promotion area.
        /// </summary>
        private double promotionBorderHeight = 20;
        public double PromotionBorderHeight { get { return promotionBorderHeight; } set { Set(nameof(PromotionBorderHeight), ref promotionBorderHeight, value); } }

        private Thickness promotionBorderMargin = new Thickness(0, -32, -10, 0);
        public Thickness PromotionBorderMargin { get { return promotionBorderMargin; } set { Set(nameof(PromotionBorderMargin), ref promotionBorderMargin, value); } }

        private ImageSource avatar;
        public ImageSource Avatar { get { return avatar; } set { Set(ref avatar, value); } }
        private ImageSource avatarHover;
        public ImageSource AvatarHover { get { return avatarHover; } set { Set(ref avatarHover, value); } }
        /// <summary>
        /// Loaded lazily, both in the constructor and again in InitAvatar. They are the fallback
        /// whenever no user is logged in or no avatar URL is known.
        /// </summary>
        private ImageSource defaultAvatar;
        private ImageSource defaultAvatarHover;
        /// <summary>
        /// Subscribed in OnContentRender. Each login status change reloads the avatar.
        /// </summary>
        private void Instance_OnPassportLoginedStatusChanged(Passport sender, EventArgs e)
        {
            InitAvatar();
        }

        /// <summary>
        /// First picks a name by language; upper-casing both sides makes the comparison
        /// case-insensitive. The variant flags then override it in the order shown, only the first
        /// matching flag applies, and one variant picks by language again. The promotion info is
        /// fetched afterwards without blocking the caller.
        /// </summary>
        public void SetAppName()
        {
            if (AppSettings.Language.ToUpper() == "ChineseSimplified".ToUpper())
            {
                AppName = "傲软录屏";
            }
            else
            {
                AppName = "PriveVel";
            }
            if (App.IsWPS)
            {
                AppName = "屏幕录制";
            }
            else if (App.IsDrateVan)
            {
                AppName = "DrateVan RecExperts";
            }
            else if (App.IsEvviria)
            {
                if (AppSettings.Language.ToUpper() == "ChineseSimplified".ToUpper())
                {
                    AppName = "福昕录屏大师";
                }
                else
                {
                    AppName = "EvviriaREC";
                }
            }
            else if (App.IsVelreDex)
            {
                AppName = "VelreDex Screen Grabber Pro";
            }

            // The promotion request runs on a background task. Its result is applied back on the
            // UI thread through Dispatcher.Invoke, because the properties it sets are bound.
            Task.Factory.StartNew(() =>
            {
                var promoteInfo = Passport.Instance.GetPromoteInfo(false, true);
                Application.Current.Dispatcher.Invoke(() =>
                {
                    // A non-empty back-image URL shows the promotion area with a slightly
                    // different margin. A null result or an empty URL hides it by setting the
                    // height to 0.
                    if (promoteInfo != null && !string.IsNullOrEmpty(promoteInfo.image_url_back))
                    {
                        PromotionImageUrl = promoteInfo.image_url_back;
                        PromotionBorderHeight = 20;
                        PromotionBorderMargin = new Thickness(0, -35, 0, 0);
                    }
                    else
                    {
                        PromotionBorderHeight = 0;
                    }
                });
            });
        }

        #region Commands
        public ICommand CloseCommand { get; private set; }

        public ICommand MinCommand { get; private set; }

        public ICommand MenuCommand { get; private set; }

        public ICommand MessageCommand { get; private set; }

        public ICommand AccountCommand { get; private set; }

        public ICommand ScheduleTaskCommand { get; private set; }

        public ICommand NavigationToolCommand { get; private set; }

        public ICommand ToolsScreenshotCommand { get; private set; }

        public ICommand ToolsDormemexMirrorCommand { get; private set; }

        public ICommand ToolsDormemexEditCommand { get; private set; }

        public ICommand ToolsMoreCommand { get; private set; }

        public ICommand ShowMainWindowCommand { get; private set; }


        public ICommand SetFloatWindowCommand { get; private set; }

        public ICommand ShowFloatWindowCommand { get; private set; }

        public ICommand PurchaseCommand { get; private set; }

        public ICommand ExitCommand { get; private set; }

        public ICommand SettingsCommand { get; private set; }

        public ICommand TutorialCommand { get; private set; }

        public ICommand OnlineHelpCommand { get; private set; }

        public ICommand ContactTechnicalSupportCommand { get; private set; }

        public ICommand ForumCommand { get; private set; }

        public ICommand SupportCommand { get; private set; }

        public ICommand FeedbackCommand { get; private set; }

        public ICommand QuestionnaireCommand { get; private set; }

        public ICommand UpdateCommand { get; private set; }

        public ICommand AboutCommand { get; private set; }

        public ICommand RecordingCommand { get; private set; }

        public ICommand RenewCommand { get; private set; }

        public ICommand RenewCommand1 { get; private set; }

        public ICommand LoginCommand { get; private set; }

        public ICommand NavigationMoreCommand { get; private set; }

        public ICommand recordTipMaskMouseDownCommand { get; private set; }

        public ICommand ServiceCommand { get; private set; }

        public ICommand RepairFileCommand { get; private set; }

        #endregion

        /// <summary>
        /// Creates the child view models and commands, then hooks all events. Only after that does
        /// it compute the app name, show the first-run record tip, adapt the chrome to the OS,
        /// initialize the account, region and light editor, and set the default avatar.
        /// </summary>
        public MainWindowViewModel(IDialogService dialogService)
        {
            MainRecControl = new MainRecControlViewModel();
            MainList = new MainListViewModel();
            RecRegin = new RecRegionViewModel();
            ToolComponentVM = new ToolComponentViewModel();
            AIToolComponentVM = new AIToolComponentViewModel();

            // Every command is a RelayCommand without a CanExecute predicate, so each one always
            // reports itself as executable. Most forward to a private Impl method further down.
            CloseCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => CloseCommandImpl());
            MinCommand = new GalaSoft.MvvmLight.Command.RelayCommand<object>((o) => { WindowState = WindowState.Minimized; });
            MenuCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => MenuCommandImpl());
            MessageCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => MessageCommandImpl());
            AccountCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => AccountCommandImpl());
            ScheduleTaskCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => ScheduleTaskCommandImpl());
            NavigationToolCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => { });
            ToolsScreenshotCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => ToolsScreenshotCommandImpl());
            ToolsDormemexMirrorCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => ToolsDormemexMirrorCommandImpl());
            ToolsDormemexEditCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => ToolsDormemexEditCommandImpl());
            ToolsMoreCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => ToolsMoreCommandImpl());
            ShowMainWindowCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => ShowMainWindowCommandImpl());
            SetFloatWindowCommand = new GalaSoft.MvvmLight.Command.RelayCommand<string>((param) => SetFloatWindowCommandImpl(param));
            ShowFloatWindowCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => ShowFloatWindowCommandImpl());
            PurchaseCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => Account.DisplayPay(PurchaseSource.MainWindow));
            ExitCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => ExitCommandImpl());
            ServiceCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => ServiceCommandImpl());
            RepairFileCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => RepairFileCommandImpl());
            NavigationMoreCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() =>
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_more_at_top_menu_bar");
            });
            SettingsCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() =>
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_settings_at_top_menu_bar");
                OptionsDialogHelper.Show(this);
            });
            TutorialCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.Tutorial));
            OnlineHelpCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.OnlineHelp));
            // The mail client check reads the user's chosen mailto handler from the registry.
            // Registry.GetValue returns null here both when the key is missing and when the value
            // is missing, because null is passed as the default.
            ContactTechnicalSupportCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() =>
            {
                try
                {
                    string valueName = "Progid";
                    string mailProgId = "";
                    if (Registry.GetValue("HKEY_CURRENT_USER\\Software\\Microsoft\\Windows\\Shell\\Associations\\UrlAssociations\\mailto\\UserChoice", valueName, null) != null)
                    {
                        mailProgId = Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\Shell\\Associations\\UrlAssociations\\mailto\\UserChoice", false).GetValue(valueName, "").ToString();
                    }
                    // With no mailto handler registered, the user sees the EmailTip message and
                    // the command stops before any mail link is started.
                    if (string.IsNullOrWhiteSpace(mailProgId))
                    {
                        string tip = Localization.Localization.Get("EmailTip");
                        MessageBoxDialogHelper.Show(this, tip, App.Name, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                }
                catch (Exception ex)
                {
                    // Any registry failure is logged and ends the command, so no mail link is
                    // started in that case.
                    log.ErrorFormat("ContactTechnicalSupport log, {0}.", ex.ToString());
                    return;
                }
                // The mail link is started on a background task with all errors swallowed. A
                // failure to launch a handler therefore shows nothing to the user.
                Task.Run(() =>
                {
                    try
                    {
                        Process.Start("mailto:techsupport@mail.example?subject=");
                    }
                    catch
                    {
                    }
                });
            });
            ForumCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.Forum));
            SupportCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.Support));
            FeedbackCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => FeedbackCommandImpl());
            QuestionnaireCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => QuestionnaireCommandImpl());
            UpdateCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => App.CheckUpdate(false));
            AboutCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => AboutDialogHelper.Show(this));
            RecordingCommand = new GalaSoft.MvvmLight.Command.RelayCommand<string>((param) => RecordingCommandImpl(param));
            RenewCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => RenewCommandImpl());
            // Masked is true only while RenewCommandImpl runs. The mask therefore covers the
            // window only as long as that call blocks.
            RenewCommand1 = new GalaSoft.MvvmLight.Command.RelayCommand(() =>
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_shopping_cart_at_top_menu_bar");
                Masked = true;
                RenewCommandImpl();
                Masked = false;
            });
            recordTipMaskMouseDownCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => recordTipMaskMouseDownCommandImpl());

            // This class listens to its own PropertyChanged. Setting WindowState, WindowVisibility
            // or ShowToolComponent from anywhere runs the matching handler in OnPropertyChanged.
            PropertyChanged += OnPropertyChanged;
            UIRecOptions.Instance.PropertyChanged += OnUIRecOptionsChanged;
            RecordManager.PreRec += OnRecordManagerPreRec;
            RecordManager.PostRec += OnRecordManagerPostRec;
            RecordManager.IsRecordingChanged += OnRecordManagerIsRecordingChanged;
            RecordManager.MovingRegionBegin += OnRecordManagerMovingRegionBegin;
            RecordManager.MovingRegionEnd += OnRecordManagerMovingRegionEnd;
            RecordManager.IsPausedChanged += OnRecordManagerIsPausedChanged;
            RecordManager.CreatFileFailed += OnCreatFileFailed;
            // Assigned rather than added, so it replaces any earlier handler; only one
            // error-message receiver exists at a time.
            RecordManager.RecErrorMessageHander = OnRecordManagerRecErrorMessage;
            ScreenshotModel.PreScreenshot += OnPreScreenshot;
            ScreenshotModel.PostScreenshot += OnPostScreenshot;
            RecordManager.RecordingTypeChanged += OnRecordingTypeChanged;
            Localization.Localization.LanguageChanged += OnLanguageChanged;

            SetAppName();

            // The first-run tip stays visible until recordTipMaskMouseDownCommandImpl sets and
            // saves ShowedRecordTip.
            if (!AppSettings.ShowedRecordTip)
            {
                RecordTipVisibility = Visibility.Visible;
            }

            // Off Windows 10, the chrome gets rounded corners of 12 and all paddings drop to zero.
            if (!AppSettings.IsWin10)
            {
                WinChromeRadius = new CornerRadius(12);
                WinChromePadding = new Thickness(0);
                WinComponentPadding = new Thickness(0);
            }
            else
            {
                // The value equals the field initializer. MvvmLight's Set does not raise for an
                // unchanged value, so the notification is raised explicitly.
                WinComponentPadding = new Thickness(20, -20, 20, 20);
                RaisePropertyChanged(nameof(WinComponentPadding));
            }

            // Account events must be hooked before RecRegin.SetUp and LightEditorInit run.
            // LightEditorInit only queues its work, so it does not block construction.
            InitAccount();
            RecRegin.SetUp();
            LightEditorInit();

            // On a fresh instance both fields are still null here, so the default images are
            // always loaded. InitAvatar later replaces Avatar with the downloaded picture after
            // login.
            if (defaultAvatar == null)
            {
                defaultAvatar = ImageResFileHelper.GetSvgImage("Account_Normal");
            }
            if (defaultAvatarHover == null)
            {
                defaultAvatarHover = ImageResFileHelper.GetSvgImage("Account_Hover");
            }
            Avatar = defaultAvatar;
            AvatarHover = defaultAvatarHover;
        }

        /// <summary>
        /// Account callbacks may arrive off the UI thread. Each one is marshalled through
        /// Dispatcher.Invoke before touching bound properties.
        /// </summary>
        private void InitAccount()
        {
            Account.Initialize();
            Account.PassportWillExpire += (sender, e) =>
            {
                Application.Current.Dispatcher.Invoke(() => ShowAccountAlert = true);
            };
            // Exceptions thrown while subscribing to NewMessage are swallowed. The class then
            // simply shows no message count.
            try
            {
                Account.NewMessage += (messageCount) =>
                {
                    Application.Current.Dispatcher.Invoke(() => NewMessageCount = messageCount);
                };
            }
            catch
            {
            }
            // The behaviour-user report runs in the background. Its boolean result is stored in
            // App.CheckNative once it returns.
            Task.Factory.StartNew(() =>
            {
                App.CheckNative = WpsBehavior.SendWpsBehaviorUser();
            });
        }

        public void SetMainWindowMask(bool isShow)
        {
            if (NeedMainWindowBeMask != null)
            {
                NeedMainWindowBeMask(isShow);
            }
        }

        /// <summary>
        /// Clears every registered hotkey and the keyboard hook before registering again. Without
        /// that, the app's own earlier registrations would collide with the new ones. It returns
        /// true when the user asked to change conflicting keys, and with setOptionsIfFail it then
        /// opens the options dialog with NeedSetHotkey set.
        /// </summary>
        public bool UpdateHotkeys(bool setOptionsIfFail, bool userSetting)
        {
            HotkeyManager.UnRegisterHotkeys();
            HotkeyManager.HookClear();
            bool needSetHotkey = false;
            RegisterHotkey(ref needSetHotkey, userSetting);

            if (needSetHotkey && setOptionsIfFail)
            {
                OptionsDialogViewModel.NeedSetHotkey = true;
                OptionsDialogViewModel viewModel = new OptionsDialogViewModel();
                OptionsDialogHelper.Show(this, viewModel);
            }

            return needSetHotkey;
        }

        /// <summary>
        /// Picks the rectangle the bar must avoid. A full-screen recording uses the recorded rect;
        /// a camera recording with webcam enabled uses the camera preview region and passes true.
        /// Otherwise the selected region is used.
        /// </summary>
        public void UpdateMainLocation()
        {
            if (RecordManager.IsRecording && RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.FullScreen)
            {
                UpdateMainWindowLocation(RecordManager.CurRecord.RecOptions.RecordRect, false);
                return;
            }
            if (RecordManager.IsRecording && RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.Camera && UIRecOptions.Instance.RecordWebcamEnabled)
            {
                UpdateMainWindowLocation(ViewModelLocator.Instance.CameraPreview.DialogRegion, true);
                return;
            }
            UpdateMainWindowLocation(UIRecOptions.Instance.SelectedRegion, false);
        }

        /// <summary>
        /// The custom-region callback must be in place before Load, because Load can call it while
        /// restoring a custom region.
        /// </summary>
        public void LoadLastRecord()
        {
            LastRecord.CutomModeSettingHandler = OnLoadLastRecordSettingCutom;
            LastRecord.Load();
        }

        public void CheckAutoRecord()
        {
            LastRecord.CheckAutoStartRec();
        }

        public void OnWindowExiting()
        {
            UIRecOptions.Instance.OnExit();
        }

        /// <summary>
        /// Looks for a crash marker in the user data folder, at top level only. Only the first .tmp
        /// file found is used, and its text is the output path of the interrupted recording.
        /// </summary>
        public void CheckBrokenFile()
        {
            var files = Directory.GetFiles(AppSettings.UserAppDataDir);
            bool hasTmp = false;
            string originalPath = "";
            string tmpFile = "";
            foreach (var f in files)
            {
                if (f.EndsWith(".tmp"))
                {
                    hasTmp = true;
                    tmpFile = f;
                    originalPath = File.ReadAllText(f);
                    log.Info("Find tmp file: " + f + ", orginal path is " + originalPath);
                    break;
                }
            }
            // An empty marker file skips all recovery. In that case the marker is also left in
            // place, because the delete below sits inside this block.
            if (hasTmp && !string.IsNullOrEmpty(originalPath))
            {
                // The in-progress recording lives next to its final path with
                // AppSettings.EncryptionExtension appended. For example, out.mp4 plus the
                // extension gives out.mp4 followed by that extension.
                string tmpRecord = originalPath + AppSettings.EncryptionExtension;
                if (File.Exists(tmpRecord))
                {
                    log.Info("Find record temp file: " + tmpRecord);
                    BehaviorStatistics.RealTimeSetDataNew("exception_exit_tip", "with_record_temp_file");
                    bool doFix = false;
                    // On a restart the repair starts without asking. Otherwise it starts only
                    // after the user confirms with Yes.
                    if (!App.IsRestart)
                    {
                        doFix = MessageBoxDialogHelper.Show(Localization.Localization.Get("FileRecoverText") + "\n" + originalPath, Localization.Localization.Get("FileRenew"), MessageBoxButton.YesNo) == MessageBoxResult.Yes;
                    }
                    if (doFix || App.IsRestart)
                    {
                        var brokenFile = new VideoRepair() { BrokenFilePath = tmpRecord, RepairFilePath = originalPath };
                        VideoRepairDialogHelper.Show(this, brokenFile);
                        if (brokenFile.Result)
                        {
                            // The repaired file replaces any existing list entry with the same
                            // path. The main window is then sent to the tray and the editor opens
                            // on the repaired file.
                            var repairedFile = new RecordAVFile(brokenFile.RepairFilePath, true);
                            var f = RecordAVFileList.FindFile(brokenFile.RepairFilePath);
                            if (f != null)
                            {
                                RecordAVFileList.Remove(f);
                            }
                            RecordAVFileList.Add(repairedFile);
                            var dic = new Dictionary<string, string>()
                            {
                                {"repair_file_by","warning_tip_window" },
                                 {"repair_file_duration",repairedFile.Duration.ToString()}
                            };
                            BehaviorStatistics.RealTimeSetDataNew(dic);
                            ViewModelLocator.Instance.Main.CloseToTray();
                            VideoEditWindowHelper.Show(null, repairedFile.FullPath, repairedFile.Bitrate, repairedFile.Fps, true, repairedFile);
                        }
                    }
                    else
                    {
                        log.Info("Cancel repair.");
                    }
                }
                else if (AppSettings.IsRunning)
                {
                    try
                    {
                        BehaviorStatistics.RealTimeSetDataNew("exception_exit_tip", "without_record_temp_file");
                        if (MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, LangEx.Get("ExceptionExitWaring"), "", LangEx.Get("ConnectCustomer"), MessageBoxImage.Exclamation) == MessageBoxResult.OK)
                        {
                            BehaviorStatistics.RealTimeSetDataNew("exception_exit_then_connect_us", "1");
                            Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.OnlineService);
                            ErrorFeedback();
                        }
                    }
                    catch (Exception)
                    {

                    }
                }
                // The marker is deleted whatever the user chose, so the prompt appears only once
                // per crash. A failed delete is only logged.
                try
                {
                    File.Delete(tmpFile);
                }
                catch (Exception ex)
                {
                    log.Info("Delete temp file filed." + ex.Message);
                }
            }
        }

        /// <summary>
        /// Re-raises change notifications for a few named states. Unknown names are ignored.
        /// </summary>
        public void RefreshState(string state)
        {
            switch (state)
            {
                case "RegionMode":
                    UIRecOptions.Instance.RaisePropertyChanged("RegionMode");
                    break;
                case "SelectedRegion":
                    UIRecOptions.Instance.RaisePropertyChanged("SelectedRegion");
                    break;
                case "WindowTitle":
                    if (App.IsWPS)
                    {
                        WindowTitle = "屏幕录制";
                    }
                    else
                    {
                        WindowTitle = App.Name;
                    }
                    UIRecOptions.Instance.RaisePropertyChanged("WindowTitle");
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// When not recording, the webcam preview is switched off before hiding; during a recording
        /// it is left running. Hiding goes through the WindowVisibility setter and so through its
        /// side effects.
        /// </summary>
        public void CloseToTray()
        {
            if (!RecordManager.IsRecording)
            {
                if (ViewModelLocator.Instance.CameraPreview.IsVisible)
                {
                    UIRecOptions.Instance.RecordWebcamEnabled = false;
                }
            }
            WindowVisibility = Visibility.Hidden;
        }

        /// <summary>
        /// Restores a custom region from the last session. When restoring last-record settings and
        /// every screen together contains the rect, the rect is reused as is. Otherwise it is
        /// recentred on the default screen, with room left below it for the bar.
        /// </summary>
        private void OnLoadLastRecordSettingCutom(System.Drawing.Rectangle rect)
        {
            UIRecOptions.Instance.RegionMode = RecordModel.SupportedRegionMode.Custom;
            if (LastRecord.IsSettingLastRecord)
            {
                if (ScreenHelper.GetAllScreenBounds().Contains(rect))
                {
                    UIRecOptions.Instance.SelectedRegion = rect;
                    SelectRegionFloatDialogHelper.Show();
                    return;
                }
            }
            // The bar height and a 12-unit gap are converted to device pixels. That way they can
            // be combined with the rect, which is in device pixels.
            int titleHeight = (int)CoordinateHelper.ToDeviceDependent(WindowHeight);
            var distence = CoordinateHelper.ToDeviceDependent(12);
            var screenBounds = ScreenHelper.DefaultScreen.Bounds;
            // Example at scale 1: a 1920x1080 screen at 0,0, an 800x600 rect and a bar height of
            // 300 give 600+12+300 = 912. That is at most 1080, so left = (1920-800)/2 = 560 and
            // top = (1080-912)/2 = 84. The region and the bar below it are centred as one block.
            int height = rect.Height + distence + titleHeight;
            // When region, gap and bar together are taller than the screen, only the region itself
            // is centred.
            if (height > screenBounds.Height)
            {
                UIRecOptions.Instance.SelectedRegion = new Rectangle(screenBounds.Left + (screenBounds.Width - rect.Width) / 2, screenBounds.Top + (screenBounds.Height - rect.Height) / 2, rect.Width, rect.Height);
            }
            else
            {
                UIRecOptions.Instance.SelectedRegion = new Rectangle(screenBounds.Left + (screenBounds.Width - rect.Width) / 2, screenBounds.Top + (screenBounds.Height - height) / 2, rect.Width, rect.Height);
            }

            SelectRegionFloatDialogHelper.Show();
        }

        /// <summary>
        /// Minimizing during a recording may bring up the floating toolbar; restoring the window
        /// hides it. The float is skipped while a screenshot suspends it and during app exit.
        /// </summary>
        private void OnWindowStateChanged()
        {
            RecRegin.UpdateVisible();

            if (WindowState == WindowState.Minimized && !suspendFloatAutoShow && !App.Exiting)
            {
                // Both hide settings must be off. The float must also still be recording or not
                // have been dismissed for this session through HideOnThisTime.
                if (!AppSettings.HideFloatWhenMinimize && RecordManager.IsRecording && !AppSettings.HideFloatWhenRec && (ViewModelLocator.Instance.Float.IsRecording || !ViewModelLocator.Instance.Float.IsHidedOnThisTime))
                {
                    FloatDialogViewModelHelper.Show();
                }
            }
            else if (WindowState == WindowState.Normal)
            {
                //窗体还原后状态下直接隐藏浮动工具栏，如果最小化前有在录制，浮动工具栏状态在重开后可以按需显示。
                FloatDialogViewModelHelper.Hide();
            }
        }

        /// <summary>
        /// Mirrors OnWindowStateChanged for hide and show. On becoming Visible it also replays a
        /// deferred reposition and, after a completed recording, schedules the promotion popup.
        /// </summary>
        private void OnWindowVisibilityChanged()
        {
            RecRegin.UpdateVisible();

            if (WindowVisibility == Visibility.Hidden && !suspendFloatAutoShow && !App.Exiting)
            {
                if (!AppSettings.HideFloatWhenMinimize && RecordManager.IsRecording && !AppSettings.HideFloatWhenRec && (ViewModelLocator.Instance.Float.IsRecording || !ViewModelLocator.Instance.Float.IsHidedOnThisTime))
                {
                    FloatDialogViewModelHelper.Show();
                }
            }
            else if (WindowVisibility == Visibility.Visible)
            {
                FloatDialogViewModelHelper.Hide();

                // The flag is cleared before the call. UpdateMainLocation can then run normally
                // now that the window is visible, instead of deferring again.
                if (isUpdateMainWindowLocation)
                {
                    isUpdateMainWindowLocation = false;
                    UpdateMainLocation();
                }

                // PopPromoteWindow waits 3000 ms before opening. It also guards itself with
                // hasPopPromote, so repeated visibility changes open at most one popup.
                if (willShowPopPromote)
                {
                    PopPromoteWindow(3000);
                }
            }

        }

        /// <summary>
        /// Does nothing when hotkeys are disabled or no window handle has been set. Otherwise it
        /// builds the ten hotkey entries and either registers them as system hotkeys or starts a
        /// keyboard hook, depending on AppSettings.HotkeyHook.
        /// </summary>
        private void RegisterHotkey(ref bool needSetHotkey, bool userSetting)
        {
            needSetHotkey = false;
            if (!AppSettings.HotkeyEnabled || HotkeyWindowHandle == IntPtr.Zero)
            {
                return;
            }

            List<HotkeyInfo> items = new List<HotkeyInfo>
            {
                new HotkeyInfo("RecCustomRegion", Localization.Localization.Get("HotkeyRecCustomRegion"), AppSettings.HotkeyRecCustomRegion, HotkeyRecCustomRegionHandler),
                new HotkeyInfo("RecStartStop", Localization.Localization.Get("HotkeyRecStartStop"), AppSettings.HotkeyRecStartStop, HotkeyRecStartStopHandler),
                new HotkeyInfo("RecPauseResume", Localization.Localization.Get("HotkeyRecPauseResume"), AppSettings.HotkeyRecPauseResume, HotkeyRecPauseResumeHandler),
                new HotkeyInfo("RecEdit", Localization.Localization.Get("HotkeyRecEdit"), AppSettings.HotkeyRecEdit, HotkeyRecEditHandler),
                new HotkeyInfo("Screenshot", Localization.Localization.Get("HotkeyScreenshot"), AppSettings.HotkeyScreenshot, HotkeyRecScreenshotResumeHandler),
                new HotkeyInfo("RecZoom", Localization.Localization.Get("HotkeyRecZoom"), AppSettings.HotkeyRecZoom, HotkeyRecZoomHandler),
                new HotkeyInfo("RecZoomFrozen", Localization.Localization.Get("HotkeyRecZoomFrozen"), AppSettings.HotkeyRecZoomFrozen, HotkeyRecZoomFrozenHandler),
                new HotkeyInfo("SpotLight", Localization.Localization.Get("HotkeySpotLight"), AppSettings.HotkeySpotLight, HotkeySpotLightHandler),
                new HotkeyInfo("Webcam", Localization.Localization.Get("HotkeyWebcam"), AppSettings.HotkeyWebcam, HotkeyWebcamHandler),
                new HotkeyInfo("TeleprompterPlay", Localization.Localization.Get("HotkeyTeleprompterPlay"), AppSettings.HotkeyTeleprompterPlay, HotkeyTeleprompterPlayHandler),
            };

            // System registration path. A failure is only logged when the user did not trigger
            // this and the error tip is off or the app started with Windows.
            if (!AppSettings.HotkeyHook)
            {
                if (!HotkeyManager.RegisterHotkeys(HotkeyWindowHandle, items))
                {
                    if (!userSetting && (!AppSettings.HotkeyErrorTip || App.StartedWithWindows))
                    {
                        log.Error("Failed hotkeys: " + HotkeyManager.GetFailedKeyNames());
                        return;
                    }

                    string tipInfo = string.Format("{0}\n{1}\n{2}", Localization.Localization.Get("HotkeyRegisterError"), HotkeyManager.GetFailedKeyNames(), Localization.Localization.Get("HotkeyChangeAsk"));
                    bool UnnoticeTip = false;
                    // The conflict dialog appears only when both tip settings are on. Ticking the
                    // do-not-show box turns HotkeyErrorTip off. Answering Yes asks the caller to
                    // open the hotkey options.
                    if (AppSettings.HotKeyConflictTip && AppSettings.HotkeyErrorTip)
                    {
                        if (MessageBoxDialogHelper.Show(this, tipInfo, App.Name, MessageBoxButton.YesNo, MessageBoxImage.Error, ref UnnoticeTip, Localization.Localization.Get("DontShowAgain")) == MessageBoxResult.Yes)
                        {
                            needSetHotkey = true;
                        }

                        AppSettings.HotkeyErrorTip = !UnnoticeTip;
                    }
                    // This is set back to true after every failed registration, whether or not the
                    // dialog was shown.
                    AppSettings.HotKeyConflictTip = true;
                }
            }
            else
            {
                // Hook path. The key strings are sorted so equal ones sit next to each other, and
                // neighbours are compared. For example, two actions both set to Ctrl+F1 become
                // adjacent and trigger the prompt, while several entries of None are ignored.
                string[] allkeys = (from p in items orderby p.AllKeys select p.AllKeys).ToArray();
                // With the ten entries built above, this length check always passes.
                if (allkeys.Length > 2)
                {
                    for (int i = 0; i < allkeys.Length - 1; i++)
                    {
                        if (allkeys[i] != "None" && allkeys[i] == allkeys[i + 1])
                        {
                            bool UnnoticeTip = false;
                            string tipInfo = string.Format("{0}\n{1}\n{2}", Localization.Localization.Get("HotkeyRegisterError"), allkeys[i], Localization.Localization.Get("HotkeyChangeAsk"));

                            // Only the first duplicate pair is reported. The loop stops after it
                            // whether the user answers Yes or not.
                            if (MessageBoxDialogHelper.Show(this, tipInfo, App.Name, MessageBoxButton.YesNo, MessageBoxImage.Error, ref UnnoticeTip, Localization.Localization.Get("DontShowAgain")) != MessageBoxResult.Yes)
                            {
                                break;
                            }

                            needSetHotkey = true; break;
                        }
                    }
                }

                // The hook is started even when a duplicate was found. Failure here is only
                // logged.
                if (!HotkeyManager.HookStart(HotkeyWindowHandle, items))
                {
                    log.Error("Failed hotkeys by hook! ");
                }
            }
        }

        private void RegisterHookHotkey(ref bool needSetHotkey, bool userSetting)
        {
        }

        /// <summary>
        /// The static hotkey handlers reach the live view model through ViewModelLocator. Each one
        /// counts the hotkey use before acting.
        /// </summary>
        private static void HotkeyRecStartStopHandler()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "use_hotkey_recording_times");
            ViewModelLocator.Instance.Main.MainRecControl.UIRecOptions.StartOrStopRecording();
            BehaviorStatistics.InRecording.HotkeyUsed = true;
        }

        private static void HotkeyRecPauseResumeHandler()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "use_hotkey_recording_times");
            RecordManager.PauseOrResume();
            BehaviorStatistics.InRecording.HotkeyUsed = true;
        }

        private static void HotkeyRecCustomRegionHandler()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "use_hotkey_recording_times");
            if (!RecordManager.IsRecording)
            {
                ViewModelLocator.Instance.Main.MainRecControl.ScreenRecControl.SelectRegionCommand.Execute(null);
                BehaviorStatistics.InRecording.HotkeyUsed = true;
            }
        }

        /// <summary>
        /// While recording, the edit command goes to the floating toolbar if it is visible,
        /// otherwise to the main control. When idle, the doodle tool is opened instead.
        /// </summary>
        private static void HotkeyRecEditHandler()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "use_hotkey_recording_times");
            if (RecordManager.IsRecording)
            {
                if (ViewModelLocator.Instance.Float.WindowVisible)
                {
                    ViewModelLocator.Instance.Float.EditRecCommand.Execute(ViewModelLocator.Instance.Float.FloatDialogWindow);
                }
                else
                {
                    ViewModelLocator.Instance.Main.MainRecControl.EditRecCommand.Execute(MainWindow.Instance);
                }
            }
            else
            {
                ViewModelLocator.Instance.Main.ToolComponentVM.OperateTool("doodle");
            }
            BehaviorStatistics.InRecording.HotkeyUsed = true;
        }

        /// <summary>
        /// Takes a screenshot directly during a recording; otherwise it opens the screenshot tool.
        /// Unlike the other handlers it does not set HotkeyUsed.
        /// </summary>
        private static void HotkeyRecScreenshotResumeHandler()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "use_hotkey_recording_times");
            if (RecordManager.IsRecording)
            {
                ScreenshotModel.TakeScreenshot();
            }
            else
            {
                ViewModelLocator.Instance.Main.ToolComponentVM.OperateTool("screenshot");
            }
        }

        /// <summary>
        /// Acts only during a recording and only when zooming is currently possible. Otherwise the
        /// key does nothing.
        /// </summary>
        private static void HotkeyRecZoomHandler()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "use_hotkey_recording_times");
            if (RecordManager.IsRecording && UIRecOptions.Instance.CanZoom)
            {
                UIRecOptions.Instance.ReduceDownOrRecoverUpCommand.Execute(null);
            }
        }

        private static void HotkeyRecZoomFrozenHandler()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "use_hotkey_recording_times");
            if (RecordManager.IsRecording && UIRecOptions.Instance.RegionZoomOpen)
            {
                UIRecOptions.Instance.FrozenZoomCommand.Execute(null);
            }
        }

        private void HotkeySpotLightHandler()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "use_hotkey_recording_times");
            if (RecordManager.IsRecording)
            {
                UIRecOptions.Instance.SpotlightCommand.Execute(null);
            }
            else
            {
                ViewModelLocator.Instance.Main.ToolComponentVM.OperateTool("spotlight");
            }
        }

        /// <summary>
        /// Toggles the webcam in any state, not only during a recording.
        /// </summary>
        private void HotkeyWebcamHandler()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "use_hotkey_recording_times");
            UIRecOptions.Instance.WebcamCommand.Execute(null);
        }
        private void HotkeyTeleprompterPlayHandler()
        {
            TeleprompterDialogHelper.PlayOrPause();
        }

        /// <summary>
        /// Reacts to UIRecOptions.RecordWebcamEnabled. RecordWebcamCommand sets the static
        /// IsWebcamEnable flag around its own shutdown of the preview, so this handler returns
        /// early and the preview is not hidden a second time.
        /// </summary>
        private void OnRecordWebcamEnableChanged()
        {
            if (UIRecOptions.IsWebcamEnable)
            {
                return;
            }
            // During a recording, the newly opened preview is activated and made topmost so it
            // stays above the recorded content.
            if (UIRecOptions.Instance.RecordWebcamEnabled)
            {
                CameraPreviewHelper.Show();
                log.InfoFormat($"WebcamPreview Open!");
                //如果在录制状态下打开摄像头，点击屏幕任意位置之后，摄像头被隐藏
                if (IsRecRecording && ViewModelLocator.Instance.CameraPreview.CameraPreviewDialogWindow != null)
                {
                    ViewModelLocator.Instance.CameraPreview.CameraPreviewDialogWindow.Activate();
                    ViewModelLocator.Instance.CameraPreview.CameraPreviewDialogWindow.Topmost = true;
                }
            }
            else
            {
                // The preview window object is dereferenced directly here, so this path assumes
                // the preview dialog was created earlier.
                ViewModelLocator.Instance.CameraPreview.CameraPreviewDialogWindow.Topmost = false;
                CameraPreviewHelper.Hide();
                log.InfoFormat($"WebcamPreview Close!");
            }
        }

        /// <summary>
        /// Moves the bar off the given rectangle, with every computation in device pixels. While
        /// the window is hidden the move is deferred. When restoring last-record settings, a stored
        /// main rect that lies on the screens is used directly. The bar is moved only if it
        /// overlaps the rect.
        /// </summary>
        private void UpdateMainWindowLocation(Rectangle rect, bool forCameraForm)
        {
            if (WindowVisibility != Visibility.Visible && !LastRecord.IsSettingLastRecord)
            {
                isUpdateMainWindowLocation = true;
                return;
            }
            if (LastRecord.IsSettingLastRecord)
            {
                Rectangle lastMainRect = RectangleHelper.RectangleFromString(LastRecord.RecMainRegion);
                if (!lastMainRect.IsEmpty)
                {
                    if (ScreenHelper.GetAllScreenBounds().Contains(lastMainRect))
                    {
                        WindowLeft = lastMainRect.Left;
                        WindowTop = lastMainRect.Top;
                        return;
                    }
                }
            }
            // mainWidth and mainHeight hold the window's left and top edges converted to device
            // pixels, while barWidth and barHeight hold its size. Together they make barRect.
            var mainWidth = (int)CoordinateHelper.ToDeviceDependent(WindowLeft);
            var barWidth = (int)CoordinateHelper.ToDeviceDependent(WindowWidth);
            var mainHeight = (int)CoordinateHelper.ToDeviceDependent(WindowTop);
            var barHeight = (int)CoordinateHelper.ToDeviceDependent(WindowHeight);
            var barRect = new Rectangle(mainWidth, mainHeight, barWidth, barHeight);
            int distence = CoordinateHelper.ToDeviceDependent(4);

            if (!barRect.IntersectsWith(rect))
            {
                return;
            }

            // pointInBounds is the screen area containing the rect's centre. The new position is
            // computed against that screen.
            var pointInBounds = ScreenHelper.GetPointInsideScreenBounds(new System.Drawing.Point(rect.Left + rect.Width / 2, rect.Top + rect.Height / 2));
            int left, top;
            // For custom, window and fixed-size regions, and for the camera form, the bar goes
            // below the rect, or above it if there is no room. Other modes centre the bar on the
            // screen.
            if (UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.Custom
                || UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.Window
                || UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.FixedSize
                || forCameraForm)
            {
                // When the screen leaves less than a bar height plus the gap both above and below
                // the rect, there is no free place. The bar then keeps its position.
                if (pointInBounds.Top > rect.Top - barHeight - distence && pointInBounds.Bottom < rect.Bottom + barHeight + distence)
                {
                    return;
                }
                // Centred horizontally on the rect and clamped to the union of all screens.
                // Example at scale 1: an 800-wide rect at x=100 and a 1050-wide bar give
                // 100+(800-1050)/2 = -25, which is clamped to a left edge of 0.
                int xMainTemp = rect.Left + (rect.Width - barWidth) / 2;
                var allScreenBounds = ScreenHelper.GetAllScreenBounds();
                if (xMainTemp < allScreenBounds.Left)
                {
                    xMainTemp = allScreenBounds.Left;
                }
                else if (xMainTemp + barWidth > allScreenBounds.Left + allScreenBounds.Width)
                {
                    xMainTemp = allScreenBounds.Left + allScreenBounds.Width - barWidth;
                }
                left = CoordinateHelper.ToDeviceIndependent(xMainTemp);

                // Example: a rect with bottom 700 and a gap of 4 gives y=704. A 300-high bar then
                // ends at 1004, which still fits a 1080-high screen, so 704 is kept.
                int yMainTemp = rect.Bottom + distence;
                if (yMainTemp + barHeight > pointInBounds.Bottom)
                {
                    yMainTemp = rect.Top - distence - barHeight;
                }
                // If placing the bar above the rect goes off the top of the screen, the bar is
                // pinned just above the screen's bottom edge instead.
                if (yMainTemp < pointInBounds.Top)
                {
                    yMainTemp = pointInBounds.Bottom - distence - barHeight;
                }
                top = CoordinateHelper.ToDeviceIndependent(yMainTemp);
            }
            else
            {
                left = CoordinateHelper.ToDeviceIndependent(pointInBounds.Left + (pointInBounds.Width - barWidth) / 2);
                top = CoordinateHelper.ToDeviceIndependent(pointInBounds.Top + (pointInBounds.Height - barHeight) / 2);
            }
            WindowLeft = left;
            WindowTop = top;
        }

        /// <summary>
        /// Refreshes the tray icon every 400 ms while recording. The timer is created once and
        /// reused until StopNotifyIconTimer discards it.
        /// </summary>
        private void StartNotifyIconTimer()
        {
            if (notifyIconTimer == null)
            {
                notifyIconTimer = new System.Timers.Timer();
                notifyIconTimer.Interval = 400;
                notifyIconTimer.Elapsed += (object sender, System.Timers.ElapsedEventArgs e) =>
                {
                    // System.Timers.Timer raises Elapsed on a pool thread. Disabling it during the
                    // handler keeps ticks from overlapping, and re-enabling it afterwards restarts
                    // the interval.
                    notifyIconTimer.Enabled = false;
                    notifyIconTimerTickCount++;
                    UpdateNotifyIcon();
                    notifyIconTimer.Enabled = true;
                };
            }
            notifyIconTimer.Start();
        }

        private void StopNotifyIconTimer()
        {
            if (notifyIconTimer != null)
            {
                // The field is cleared before stopping. The next StartNotifyIconTimer call then
                // builds a new timer instead of restarting a disposed one.
                var timer = notifyIconTimer;
                notifyIconTimer = null;
                timer.Stop();
                timer.Dispose();
            }

            // A final refresh leaves the tray on the normal or paused icon that matches the
            // current state.
            notifyIconTimerTickCount = 0;
            UpdateNotifyIcon();
        }

        /// <summary>
        /// Paused takes precedence over recording. When not recording, the normal icon is shown.
        /// </summary>
        private void UpdateNotifyIcon()
        {
            if (RecordManager.IsRecording)
            {
                if (RecordManager.IsPaused)
                {
                    NotifyIconSource = notifyIconPaused;
                }
                else
                {
                    NotifyIconSource = notifyIconRecording;
                }
            }
            else
            {
                NotifyIconSource = notifyIconNormal;
            }
        }

        /// <summary>
        /// Collects the app's log files, crash dumps and matching recorder logs into the feedback
        /// package, then submits it. A failure while collecting is logged, and the feedback is
        /// still submitted with whatever was added.
        /// </summary>
        private void ErrorFeedback()
        {
            try
            {
                string existLogFileDir = Path.Combine(AppSettings.UserAppDataPath, "log\\");
                Feedback.AddLogFile(Path.Combine(AppSettings.UserAppDataPath, "log\\PriveVel.log"), true);
                Feedback.AddLogFile(Path.Combine(AppSettings.UserAppDataPath, "log\\PriveVel.log.1"));
                Feedback.AddLogFile(Path.Combine(AppSettings.UserAppDataPath, "log\\PriveVel.log.2"));
                Feedback.AddLogFile(Path.Combine(AppSettings.UserAppDataPath, "log\\Zenvitor.Utils.Screenshot.dll.log"));
                Feedback.AddLogFile(Path.Combine(AppSettings.UserAppDataPath, "log\\Zenvitor.CommUtilities.Native.log"));
                Feedback.AddLogFile(Zenvitor.Utils.Record.Config.LogFile);
                Feedback.AddLogFile(Zenvitor.Utils.Record.Config.LogFileWXCapture);
                Feedback.AddLogFile(Zenvitor.Net.Upload.Config.LogFile, true);
                Feedback.AddLogFile(Zenvitor.CommUtilities.Config.CommUtilitiesLogFile);
                Feedback.AddLogFile(VideoPlayer.LogFile);
                //录制调用记录的dmp文件
                DirectoryInfo root = new DirectoryInfo(existLogFileDir);
                // Every dump file in the log folder is attached, not just the newest.
                foreach (FileInfo file in root.GetFiles("*.dmp"))
                {
                    Feedback.AddLogFile(file.FullName);
                }
                //录制调用记录下的微信的log文件
                foreach (FileInfo file in root.GetFiles("*.log"))
                {
                    if (file.FullName.Contains("WXMedia"))
                    {
                        Feedback.AddLogFile(file.FullName);
                    }
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in feedback adding log, {0}.", ex.Message);
            }
            Feedback.SubmitFeedback(false);
        }

        /// <summary>
        /// Set once a promotion popup has been opened. From then on PopPromoteWindow returns at
        /// once for the life of this instance.
        /// </summary>
        bool hasPopPromote = false;


        /// <summary>
        /// Opens the promotion window at most once. It is skipped in two build variants and when
        /// the current promotion id equals the last one shown. The promotion info is fetched
        /// synchronously on the calling thread before the delay starts.
        /// </summary>
        public void PopPromoteWindow(int dowait)
        {
            if (hasPopPromote)
            {
                return;
            }
            if (App.IsWPS || App.IsEvviria)
            {
                return;
            }
            bool has = false;
            var lastPopPromoteId = AppSettings.LastPopPromoteId;
            var promoteInfo = Passport.Instance.GetPromoteInfo(false, true);
            if (promoteInfo != null && promoteInfo.id != lastPopPromoteId)
            {
                has = true;
            }
            if (has)
            {
                // The wait runs on a separately started task, so the caller is not blocked. After
                // dowait milliseconds the state is checked again, because a recording or exit may
                // have begun in the meantime.
                Task task = new Task(() =>
                {
                    Thread.Sleep(dowait);
                    if (!RecordManager.IsStarting && !IsRecRecording && !App.WillDoExiting)
                    {
                        log.Info("Has promote.");
                        hasPopPromote = true;
                        // Storing the id means the same promotion is not shown again in a later
                        // session.
                        AppSettings.LastPopPromoteId = promoteInfo.id.ToString();
                        Passport.Instance.OpenPromoteWindow(true, false);
                    }
                });
                task.Start();
            }
        }

        /// <summary>
        /// Set after a recording ends without error, until a popup has been shown.
        /// OnWindowVisibilityChanged reads it when the window becomes visible.
        /// </summary>
        private bool willShowPopPromote = false;

        /// <summary>
        /// Shows the default pictures when no user is logged in or no avatar URL exists. Otherwise
        /// it downloads the avatar. Download or decode errors are swallowed, leaving whatever
        /// avatar was shown before.
        /// </summary>
        public async void InitAvatar()
        {
            if (defaultAvatar == null)
            {
                defaultAvatar = ImageResFileHelper.GetSvgImage("Account_Normal");
            }
            if (defaultAvatarHover == null)
            {
                defaultAvatarHover = ImageResFileHelper.GetSvgImage("Account_Hover");
            }
            if (!Account.IsLogged || string.IsNullOrEmpty(Passport.Instance.AvatarUrl))
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    Avatar = defaultAvatar;
                    AvatarHover = defaultAvatarHover;
                });
                return;
            }
            try
            {
                using (HttpClient client = new HttpClient())
                {
                    var task = await client.GetStreamAsync(Passport.Instance.AvatarUrl);
                    var bitmap = new BitmapImage();
                    bitmap.BeginInit();
                    // Setting only DecodePixelWidth decodes the image 100 pixels wide and keeps
                    // its aspect ratio, which limits memory for a small avatar.
                    bitmap.DecodePixelWidth = 100;
                    bitmap.StreamSource = task;
                    bitmap.EndInit();
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        // The same bitmap is used for both the normal and the hover state once a
                        // real avatar is loaded.
                        Avatar = AvatarHover = bitmap;
                    });
                }
            }
            catch
            {

            }
        }

        #region handle
        private void OnLanguageChanged()
        {
            SetAppName();
        }

        private void OnPropertyChanged(Object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(WindowState):
                    OnWindowStateChanged();
                    break;
                case nameof(WindowVisibility):
                    OnWindowVisibilityChanged();
                    break;
                case nameof(ShowToolComponent):
                    // When the tool panel is shown, the bottom corners become square (12,12,0,0)
                    // so the window joins the panel below.
                    WinBottomRadius = ShowToolComponent ? new CornerRadius(12, 12, 0, 0) : new CornerRadius(12);
                    break;
                default:
                    break;
            }
        }

        private void OnUIRecOptionsChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(UIRecOptions.RecordWebcamEnabled))
            {
                OnRecordWebcamEnableChanged();
            }
        }

        /// <summary>
        /// Runs before a recording starts. When UI hiding is enabled and the recording is a fresh
        /// start, the window is minimized, and ResotoreInterface is marked so that
        /// OnRecordManagerPostRec brings it back.
        /// </summary>
        private void OnRecordManagerPreRec(RecPreEventArgs e)
        {
            Application.Current.Dispatcher.Invoke(() =>
            {
                if (AppSettings.RecHideUI && RecordManager.IsNewBegin)
                {
                    WindowState = WindowState.Minimized;
                    if (e.CurRecord != null)
                    {
                        e.CurRecord.ResotoreInterface = true;
                    }
                }
            });
        }

        /// <summary>
        /// Runs after a recording. During app exit nothing happens here, so the closing window is
        /// not restored.
        /// </summary>
        private void OnRecordManagerPostRec(RecPostEventArgs e)
        {
            if (!App.Exiting)
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    // GIF recordings restore MainWindow directly; other types go through
                    // ActivateWindow. Automatic cuts are skipped, so splitting a long recording
                    // does not bring the window up.
                    if (e.CurRecord != null && e.CurRecord.ResotoreInterface && !e.IsAutoCut)
                    {
                        if (e.CurRecord.RecOptions.RecordType == enumRecType.Gif)
                        {
                            MainWindow.Instance.Visibility = Visibility.Visible;
                            if (MainWindow.Instance.WindowState != WindowState.Normal)
                            {
                                MainWindow.Instance.WindowState = WindowState.Normal;
                            }
                        }
                        else
                        {
                            ActivateWindow?.Invoke();
                        }
                    }
                    // Only a clean, non-cut result hides the float, records LastRecordFile, opens
                    // the file list and arms the promotion popup.
                    if (!e.Errored && !e.IsAutoCut)
                    {
                        FloatDialogViewModelHelper.Hide();
                        LastRecordFile = e.File;
                        MainRecControl.ShowHideListCommand.Execute(e.File);

                        if (!hasPopPromote)
                        {
                            willShowPopPromote = true;
                        }
                    }
                });
            }
        }

        /// <summary>
        /// Keeps the UI in step with the recording flag on the UI thread. The window is topmost
        /// during non-GIF recordings, the tray icon animates, and the float is shown or hidden
        /// based on window state.
        /// </summary>
        private void OnRecordManagerIsRecordingChanged()
        {
            Application.Current.Dispatcher.Invoke(() =>
            {
                IsRecRecording = RecordManager.IsRecording;
                if (RecordManager.CurRecord?.RecOptions.RecordType != enumRecType.Gif)
                {
                    WindowTopmost = IsRecRecording;
                }

                if (RecordManager.IsRecording)
                {
                    StartNotifyIconTimer();
                }
                else
                {
                    StopNotifyIconTimer();
                }

                if (IsRecRecording)
                {
                    // With the window hidden, game and camera recordings bring the window back.
                    // GIF recordings always show the float, and other types show it unless
                    // HideFloatWhenRec is set.
                    if (WindowVisibility != Visibility.Visible)
                    {
                        if (RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.GameFall ||
                            RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.Camera)
                        {
                            WindowVisibility = Visibility.Visible;
                        }
                        else if (RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.Gif)
                        {
                            FloatDialogViewModelHelper.Show();
                        }
                        else if (!AppSettings.HideFloatWhenRec)
                        {
                            FloatDialogViewModelHelper.Show();
                        }
                    }
                    else if (WindowState == WindowState.Minimized)
                    {
                        // When the window is minimized, both hide settings must be off for the
                        // float to appear. A normal visible window hides the float.
                        if (!AppSettings.HideFloatWhenRec && !AppSettings.HideFloatWhenMinimize)
                        {
                            FloatDialogViewModelHelper.Show();
                        }
                    }
                    else
                    {
                        FloatDialogViewModelHelper.Hide();
                    }
                }
            });
        }

        private void OnRecordManagerMovingRegionBegin()
        {
            FloatDialogViewModelHelper.Hide();
        }

        /// <summary>
        /// The float comes back after a region move only during a recording, only while the main
        /// window is hidden or minimized, and only if HideFloatWhenRec is off.
        /// </summary>
        private void OnRecordManagerMovingRegionEnd()
        {
            if (IsRecRecording)
            {
                if (WindowVisibility != Visibility.Visible || WindowState == WindowState.Minimized)
                {
                    if (!AppSettings.HideFloatWhenRec)
                    {
                        FloatDialogViewModelHelper.Show();
                    }
                }
            }
        }

        private void OnRecordManagerIsPausedChanged()
        {
            IsRecPaused = RecordManager.IsPaused;
            UpdateNotifyIcon();
        }

        /// <summary>
        /// Reports a failed output file. A missing file offers a restart as administrator. Five
        /// other codes each show their own error number in the ErrorNumberHint text through the
        /// [#Error#] placeholder. Unknown codes show nothing.
        /// </summary>
        private void OnCreatFileFailed(int code)
        {
            switch (code)
            {
                case (int)enumCreatFileError.eFileNotFind:
                    {
                        Application.Current.Dispatcher.Invoke(() =>
                            {
                                bool alwaysUse = true;
                                // The run-as-admin checkbox starts ticked. Answering Yes saves
                                // that choice, flags App.RunAsAdmin and LastRecord.IsGameOn, and
                                // runs ExitCommand.
                                if (MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, Localization.Localization.Get("FileNotCreat") + "\n" + Localization.Localization.Get("IfRunAsAdmin"), "", MessageBoxButton.YesNo, MessageBoxImage.Question, ref alwaysUse, Localization.Localization.Get("AlwaysRunAsAdmin")) == MessageBoxResult.Yes)
                                {
                                    AppSettings.RunAsAdminAlways = alwaysUse;
                                    App.RunAsAdmin = true;
                                    LastRecord.IsGameOn = true;
                                    ViewModelLocator.Instance.Main.ExitCommand?.Execute(null);
                                }
                            });
                        break;
                    }
                case (int)enumCreatFileError.eFileCanNotUse:
                case (int)enumCreatFileError.eFileSizeZero:
                case (int)enumCreatFileError.eFileByEncode:
                case (int)enumCreatFileError.eFileByTootSlow:
                case (int)enumCreatFileError.eFileCanNotTransCode:
                    {
                        string error = "";
                        if (code == (int)enumCreatFileError.eFileCanNotUse)
                        {
                            error = "EN00001";
                        }
                        else if (code == (int)enumCreatFileError.eFileSizeZero)
                        {
                            error = "EN00002";
                        }
                        else if (code == (int)enumCreatFileError.eFileByEncode)
                        {
                            error = "EN00003";
                        }
                        else if (code == (int)enumCreatFileError.eFileByTootSlow)
                        {
                            error = "EN00004";
                        }
                        else if (code == (int)enumCreatFileError.eFileCanNotTransCode)
                        {
                            error = "EN00005";
                        }

                        Application.Current.Dispatcher.Invoke(() =>
                            {
                                ErrorMessageDialogHelper.Show(this, Localization.Localization.Get("ErrorNumberHint").Replace("[#Error#]", error));
                            });

                        break;
                    }
                default:
                    break;
            }
            // The error type is reset after every call, including for codes that showed nothing.
            RecordManager.errorCreatFileType = enumCreatFileError.eFileNoError;
        }

        /// <summary>
        /// Only low disk space is reported to the user; other codes are ignored here. A null
        /// message or path is shown as empty text.
        /// </summary>
        private void OnRecordManagerRecErrorMessage(string outputFile, enumErrorCode errorCode, string message)
        {
            if (errorCode == enumErrorCode.eLowDiskSpace)
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    MessageBoxDialogHelper.Show(string.Format("{0} {1}\n{2}", Localization.Localization.Get("NotEnoughSpace"), message ?? "", outputFile ?? ""), Localization.Localization.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        /// <summary>
        /// Saves the visibility before the screenshot so OnPostScreenshot can put it back exactly.
        /// The window is hidden only when ScreenshotHideUI is on.
        /// </summary>
        private void OnPreScreenshot()
        {
            suspendFloatAutoShow = true;
            visibilityBeforeScreenshot = WindowVisibility;
            if (AppSettings.ScreenshotHideUI)
            {
                WindowVisibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Restoring goes through the WindowVisibility setter. A restore to Visible therefore runs
        /// the usual show logic, such as hiding the float.
        /// </summary>
        private void OnPostScreenshot()
        {
            suspendFloatAutoShow = false;
            WindowVisibility = visibilityBeforeScreenshot;
        }

        private void OnRecordingTypeChanged()
        {
            RecordingTypeShow = RecordManager.RecordingType;
            // && binds tighter than ||. The block runs for any type other than Vedio, or for Vedio
            // in window mode.
            if (RecordManager.RecordingType != RecordType.Vedio || RecordManager.RecordingType == RecordType.Vedio && UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Window)
            {
                // RecordingType 2 is the value RecordWebcamCommand stores. In every other case the
                // open camera preview is closed and the webcam is switched off.
                if (AppSettings.RecordingType != 2 && ViewModelLocator.Instance.CameraPreview.IsVisible)
                {
                    ViewModelLocator.Instance.CameraPreview.CameraPreviewDialogWindow.Topmost = false;
                    CameraPreviewHelper.Close();
                    UIRecOptions.RecordWebcamEnabled = false;
                    UIRecOptions.Instance.RecordWebcamEnabled = false;
                }
            }
        }
        #endregion

        /// <summary>
        /// Only index 3 selects game parameters. Every other index, including 1 from the audio
        /// command, gets the normal file format and frame rate. App.InitGameSetting runs after
        /// App.IsGame changes in every branch.
        /// </summary>
        private void SetParaForRecord(int recordIndex)
        {
            switch (recordIndex)
            {
                case 0:  //配置普通录制应有的参数
                    AppSettings.IsRecordGame = false;
                    App.IsGame = false;
                    App.InitGameSetting();
                    AppSettings.OutputVideoFileFormat = AppSettings.NormalStagingFileFormat;
                    AppSettings.RecVideoFrameRate = AppSettings.NormalStagingFrameRate;
                    break;
                case 3:  //配置游戏录制应有的参数
                    AppSettings.IsRecordGame = true;
                    App.IsGame = true;
                    App.InitGameSetting();
                    AppSettings.OutputVideoFileFormat = AppSettings.GameStagingFileFormat;
                    AppSettings.RecVideoFrameRate = AppSettings.GameStagingFrameRate;
                    break;
                default:  //默认为普通录制参数
                    AppSettings.IsRecordGame = false;
                    App.IsGame = false;
                    App.InitGameSetting();
                    AppSettings.OutputVideoFileFormat = AppSettings.NormalStagingFileFormat;
                    AppSettings.RecVideoFrameRate = AppSettings.NormalStagingFrameRate;
                    break;
            }
        }

        /// <summary>
        /// Skipped on the mode selection page. If a record name is set, the menu index is synced to
        /// it first. The stored type is replayed, or 3 when App.IsGame is set.
        /// </summary>
        public void Init_SetMainPage()
        {
            if (!AppSettings.IsModeSelectPage)
            {
                int recordingType = AppSettings.RecordingType;
                if (!string.IsNullOrEmpty(ViewModelLocator.Instance.Main.MainRecControl.RecordName))
                {
                    ViewModelLocator.Instance.Main.MainRecControl.RecordMenuIndex = ViewModelLocator.Instance.Main.MainRecControl.RecordMenuItems.IndexOf(ViewModelLocator.Instance.Main.MainRecControl.RecordName);
                    ViewModelLocator.Instance.Main.MainRecControl.RecordMenuItem = ViewModelLocator.Instance.Main.MainRecControl.RecordName;
                }
                ViewModelLocator.Instance.Main.MainRecControl.RecordMenuItemAction(App.IsGame ? 3 : recordingType, "");
            }
        }

        /// <summary>
        /// Each call adds another handler to the passport event, so it is meant to run once per
        /// instance.
        /// </summary>
        internal void OnContentRender()
        {
            Passport.Instance.OnPassportLoginedStatusChanged += Instance_OnPassportLoginedStatusChanged;
        }

        /// <summary>
        /// The init is queued with BeginInvoke from a pool thread. It then runs on the UI thread
        /// after the caller has returned, not inside the constructor.
        /// </summary>
        public void LightEditorInit()
        {
            Task.Run(() =>
            {
                //防止卡死
                Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                {
                    LightEditorOperate.Init();
                }));
            });
        }

        #region Command function

        /// <summary>
        /// Two build variants go straight to the settings dialog. One of them also reports the
        /// click before opening it. All other builds open the popup menu.
        /// </summary>
        private void MenuCommandImpl()
        {
            if (App.IsWPS)
            {
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.privevel_mainpanel, WpsSendKey.click, "options");
                SettingsCommand.Execute(null);
            }
            else if (App.IsEvviria)
            {
                SettingsCommand.Execute(null);
            }
            else
            {
                MenuPopupIsOpen = true;
            }
        }

        private void MessageCommandImpl()
        {
        }

        /// <summary>
        /// Always counts the click and clears the expiry alert. The account dialog opens only when
        /// Account.UseNativeCommon is set, with the window masked while it is shown.
        /// </summary>
        private void AccountCommandImpl()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_login_at_top_menu_bar");
            ShowAccountAlert = false;

            if (Account.UseNativeCommon)
            {
                Masked = true;
                Account.Display();
                Masked = false;
            }
        }

        private void ScheduleTaskCommandImpl()
        {
            ScheduleTaskDialogHelper.Show(this);
        }

        private void ShowMainWindowCommandImpl()
        {
            if (ActivateWindow != null)
            {
                ActivateWindow();
            }
        }

        private void ToolsDormemexMirrorCommandImpl()
        {
            Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.DormemexMirror);
        }
        private void ToolsDormemexEditCommandImpl()
        {
            Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.BeeCut);
        }

        private void ToolsMoreCommandImpl()
        {
            Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.ZenvitorStore);
        }

        private void ToolsScreenshotCommandImpl()
        {
            ScreenshotModel.DoScreenshot();
        }

        /// <summary>
        /// One variant buys through its own model. If its buy parameter comes back empty, it is
        /// requested once more. All other builds show the standard payment dialog.
        /// </summary>
        private void RenewCommandImpl()
        {
            if (App.IsEvviria)
            {
                EvviriaModel.Purchase(string.IsNullOrEmpty(EvviriaBuyParm) ? BehaviorStatistics.GetEvviriaBuyParam() : EvviriaBuyParm);
            }
            else
            {
                Account.DisplayPay(PurchaseSource.MainWindow);
            }
        }

        /// <summary>
        /// "1" and "2" flip the two hide settings, and "0" dismisses the float for this session
        /// only. Any other parameter is ignored.
        /// </summary>
        private void SetFloatWindowCommandImpl(string param)
        {
            if (param == "1")
            {
                AppSettings.HideFloatWhenRec = !AppSettings.HideFloatWhenRec;
            }
            else if (param == "2")
            {
                AppSettings.HideFloatWhenMinimize = !AppSettings.HideFloatWhenMinimize;
            }
            else if (param == "0")
            {
                Float.HideOnThisTime();
            }
        }

        /// <summary>
        /// Shows the float immediately only during a recording. In every case it clears both hide
        /// settings so the float can return automatically later.
        /// </summary>
        private void ShowFloatWindowCommandImpl()
        {
            if (RecordManager.IsRecording)
            {
                FloatDialogViewModelHelper.Show();
            }
            AppSettings.HideFloatWhenMinimize = false;
            AppSettings.HideFloatWhenRec = false;
        }

        /// <summary>
        /// WillDoExiting is set first so background work such as PopPromoteWindow can see that an
        /// exit is pending. Every early return sets it back to false.
        /// </summary>
        private void CloseCommandImpl()
        {
            WpsBehavior.SendWpsBehaviorData(new WpsSendData(WPSSendEvent.privevel_mainpanel, WpsSendKey.click, "close"), 1000);
            App.WillDoExiting = true;
            // Non-activated users of the standard build see a promotion payment dialog before any
            // exit confirmation.
            if (!App.IsWPS && !App.IsEvviria && !Account.IsActived)
            {
                Account.DisplayPromotionPay();
            }

            if (!App.IsWPS && !App.IsEvviria && AppSettings.ExitConfirm)
            {
                if (!CloseActionDialogHelper.Show(this))
                {
                    App.WillDoExiting = false;
                    return;
                }
            }

            // With close-to-tray enabled the app only hides and stays running.
            if (!App.IsWPS && !App.IsEvviria && AppSettings.CloseToTray)
            {
                CloseToTray();
                App.WillDoExiting = false;
                return;
            }

            // While recording, confirming with Yes cancels the recording. The window then closes
            // from CancelRecordingForExit once the recorder reports the stop, not here.
            if (RecordManager.IsRecording)
            {
                if (MessageBoxDialogHelper.Show(
                            this,
                            string.Format(
                                    "{0}\n{1}",
                                    Localization.Localization.Get("SureStopRecording"),
                                    Localization.Localization.Get("RecordingWillNotSave")),
                            Localization.Localization.Get("Confirm"),
                            MessageBoxButton.YesNo,
                            MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    App.Exiting = true;
                    WindowVisibility = Visibility.Hidden;
                    CancelRecordingForExit();
                }
                App.WillDoExiting = false;
            }
            else
            {
                // App.Exiting must be set before hiding, so the visibility handlers skip showing
                // the float. Hooks and the region window are cleared before the window closes.
                App.Exiting = true;
                WindowVisibility = Visibility.Hidden;
                HotkeyManager.HookClear();
                RecRegin.Close?.Invoke();
                CloseWindow();
            }
        }

        /// <summary>
        /// Same ending as CloseCommandImpl, without the promotion, the exit confirmation and the
        /// close-to-tray steps.
        /// </summary>
        private void ExitCommandImpl()
        {
            if (RecordManager.IsRecording)
            {
                if (MessageBoxDialogHelper.Show(
                            this,
                            string.Format(
                                    "{0}\n{1}",
                                    Localization.Localization.Get("SureStopRecording"),
                                    Localization.Localization.Get("RecordingWillNotSave")),
                            Localization.Localization.Get("Confirm"),
                            MessageBoxButton.YesNo,
                            MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    App.Exiting = true;
                    WindowVisibility = Visibility.Hidden;
                    CancelRecordingForExit();
                }
                App.WillDoExiting = false;
            }
            else
            {
                App.Exiting = true;
                WindowVisibility = Visibility.Hidden;
                HotkeyManager.HookClear();
                RecRegin.Close?.Invoke();
                CloseWindow();
            }
        }

        private void ServiceCommandImpl()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_service_at_top_menu_bar");
            Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.OnlineService);
        }

        /// <summary>
        /// Lets the user pick a broken recording, derives the output path, and runs the repair
        /// dialog. On success it refreshes the file list and opens the editor just as
        /// CheckBrokenFile does.
        /// </summary>
        private void RepairFileCommandImpl()
        {
            BehaviorStatistics.RealTimeSetDataNew("click_repair_temp_file_menu", "1");
            OpenFileDialog selectBrokenFileDialog = new OpenFileDialog();
            // Offers files with the encryption extension or ending in .temp.flv. An All Files
            // option is also provided.
            selectBrokenFileDialog.Filter = "Repair Files|*" + AppSettings.EncryptionExtension + ";*.temp.flv|All Files|*.*";
            selectBrokenFileDialog.CheckFileExists = true;
            selectBrokenFileDialog.Multiselect = false;
            selectBrokenFileDialog.InitialDirectory = AppSettings.OutputSaveDir;
            if (!selectBrokenFileDialog.ShowDialog().GetValueOrDefault())
            {
                return;
            }
            var brokenFilePath = selectBrokenFileDialog.FileName;
            // The last extension is dropped, then every ".temp" is removed. Example:
            // "a.mp4.temp.flv" gives "a.mp4.temp" and then "a.mp4". "b.temp.flv" gives "b", which
            // has no extension and becomes "b.mp4" below.
            string repairFilePath = Path.Combine(Path.GetDirectoryName(brokenFilePath), Path.GetFileNameWithoutExtension(brokenFilePath).Replace(".temp", ""));
            if (string.IsNullOrEmpty(Path.GetExtension(repairFilePath)))
            {
                repairFilePath = repairFilePath + ".mp4";
            }
            var brokenFile = new VideoRepair() { BrokenFilePath = brokenFilePath, RepairFilePath = repairFilePath };
            VideoRepairDialogHelper.Show(this, brokenFile);
            if (brokenFile.Result)
            {
                var repairedFile = new RecordAVFile(brokenFile.RepairFilePath, true);
                var f = RecordAVFileList.FindFile(brokenFile.RepairFilePath);
                if (f != null)
                {
                    RecordAVFileList.Remove(f);
                }
                RecordAVFileList.Add(repairedFile);
                var dic = new Dictionary<string, string>()
                {
                    {"repair_file_by","menu_click" },
                    {"repair_file_duration",repairedFile.Duration.ToString()}
                };
                BehaviorStatistics.RealTimeSetDataNew(dic);
                ViewModelLocator.Instance.Main.CloseToTray();
                VideoEditWindowHelper.Show(null, repairedFile.FullPath, repairedFile.Bitrate, repairedFile.Fps, true, repairedFile);
            }
        }

        /// <summary>
        /// The stop handler is added before cancelling, so the stop event cannot be missed. It
        /// reacts only to a normal recorder stop during exit: it deletes the partial output and
        /// closes the window on the UI thread. Each call adds another handler.
        /// </summary>
        private void CancelRecordingForExit()
        {
            Rec.onStopped += ((sessionID, stopType, outputFile) =>
            {
                if (stopType == enumRecStopType.eRec && App.Exiting)
                {
                    FileDirectoryHelper.TryDelFile(outputFile);
                    Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        CloseWindow();
                    }));
                }
            });
            RecordManager.CancelRecording();
        }

        private void QuestionnaireCommandImpl()
        {
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_questionnaire", "1");
            Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.QuestionnaireUrl);
        }

        /// <summary>
        /// One variant opens a contact page instead of sending feedback. Otherwise the same log set
        /// as ErrorFeedback is collected and submitted through the parameterless SubmitFeedback.
        /// </summary>
        private void FeedbackCommandImpl()
        {
            if (App.IsVelreDex)
            {
                Zenvitor.CommUtilities.Native.Utils.OpenFile("https://www.vendor.example/support/contact-us");
                return;
            }
            try
            {
                string existLogFileDir = Path.Combine(AppSettings.UserAppDataPath, "log\\");
                Feedback.AddLogFile(Path.Combine(AppSettings.UserAppDataPath, "log\\PriveVel.log"), true);
                Feedback.AddLogFile(Path.Combine(AppSettings.UserAppDataPath, "log\\PriveVel.log.1"));
                Feedback.AddLogFile(Path.Combine(AppSettings.UserAppDataPath, "log\\PriveVel.log.2"));
                Feedback.AddLogFile(Path.Combine(AppSettings.UserAppDataPath, "log\\Zenvitor.Utils.Screenshot.dll.log"));
                Feedback.AddLogFile(Path.Combine(AppSettings.UserAppDataPath, "log\\Zenvitor.CommUtilities.Native.log"));
                Feedback.AddLogFile(Zenvitor.Utils.Record.Config.LogFile);
                Feedback.AddLogFile(Zenvitor.Utils.Record.Config.LogFileWXCapture);
                Feedback.AddLogFile(Zenvitor.Net.Upload.Config.LogFile, true);
                Feedback.AddLogFile(Zenvitor.CommUtilities.Config.CommUtilitiesLogFile);
                Feedback.AddLogFile(VideoPlayer.LogFile);
                //录制调用记录的dmp文件
                DirectoryInfo root = new DirectoryInfo(existLogFileDir);
                foreach (FileInfo file in root.GetFiles("*.dmp"))
                {
                    Feedback.AddLogFile(file.FullName);
                }
                //录制调用记录下的微信的log文件
                foreach (FileInfo file in root.GetFiles("*.log"))
                {
                    if (file.FullName.Contains("WXMedia"))
                    {
                        Feedback.AddLogFile(file.FullName);
                    }
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in feedback adding log, {0}.", ex.Message);
            }

            Feedback.SubmitFeedback();
        }

        /// <summary>
        /// Hides the first-run tip and saves the config immediately, so the tip stays gone after a
        /// restart.
        /// </summary>
        private void recordTipMaskMouseDownCommandImpl()
        {
            RecordTipVisibility = Visibility.Collapsed;
            AppSettings.ShowedRecordTip = true;
            AppSettings.SaveConfig();
        }
        #endregion


        /// <summary>
        /// Maps the four state names to the matching UIRecOptions command. Any other string does
        /// nothing.
        /// </summary>
        private void RecordingCommandImpl(string param)
        {
            switch (param)
            {
                case "Start":
                    UIRecOptions.Instance.StartRecCommand.Execute(null);
                    break;
                case "Pause":
                    UIRecOptions.Instance.PauseRecCommand.Execute(null);
                    break;
                case "Resume":
                    UIRecOptions.Instance.ResumeRecCommand.Execute(null);
                    break;
                case "Stop":
                    UIRecOptions.Instance.StopRecCommand.Execute(null);
                    break;
            }
        }

        /// <summary>
        /// This getter and the following command getters build a new RelayCommand on every read.
        /// </summary>
        public ICommand RecordAudioCommand
        {
            get
            {
                return new GalaSoft.MvvmLight.Command.RelayCommand(() =>
                {
                    MainRecControl.IsModeSelectPage = false;
                    AppSettings.RecordingType = 1;
                    // RecordingType 1 falls into the default branch of SetParaForRecord, so audio
                    // mode uses the normal video format and frame rate.
                    SetParaForRecord(AppSettings.RecordingType);
                    UIRecOptions.Instance.GameModeOn = false;
                    // The controls and audio wave check are reset only when switching from another
                    // type. The audio page is selected in every case.
                    if (RecordManager.RecordingType != RecordType.Audio)
                    {
                        RecordManager.RecordingType = RecordType.Audio;
                        UIRecOptions.Instance.RecordingCtrlsVisibility = Visibility.Collapsed;
                        UIRecOptions.Instance.NonRecordingCtrlsVisibility = Visibility.Collapsed;
                        UIRecOptions.Instance.NonRecordingCtrlsVisibilityStart = Visibility.Visible;
                        UIRecOptions.Instance.NonRecordingCtrlsVisibilityTool = Visibility.Visible;
                        MainRecControl.AudioRecControl.CheckingAudioWaveData = true;
                        RaisePropertyChanged(nameof(MainRecControl.AudioRecControl.CheckingAudioWaveData));
                        UIRecOptions.Instance.RaisePropertyChanged(nameof(UIRecOptions.NonRecordingCtrlsVisibility));
                    }
                    MainRecControl.CurrentPageViewModel = MainRecControl.AudioRecControl;
                    RecRegin.UpdateVisible();
                });
            }
        }

        /// <summary>
        /// The int parameter goes to SetParaForRecord, so 3 applies game parameters and any other
        /// value applies normal ones. AppSettings.RecordingType is stored as 0 either way.
        /// </summary>
        public ICommand RecordVedioCommand
        {
            get
            {
                return new GalaSoft.MvvmLight.Command.RelayCommand<int>(
                    (type) =>
                    {
                        MainRecControl.IsModeSelectPage = false;
                        AppSettings.RecordingType = 0;
                        SetParaForRecord(type);
                        // Leaving another type, window mode or game mode resets the screen
                        // recorder to full screen with non-recording controls shown. Plain
                        // full-screen video keeps its current region.
                        if (RecordManager.RecordingType != RecordType.Vedio || UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Window || UIRecOptions.Instance.GameModeOn)
                        {
                            UIRecOptions.Instance.GameModeOn = false;
                            UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Fullscreen;

                            RecordManager.RecordingType = RecordType.Vedio;
                            UIRecOptions.Instance.RecordingCtrlsVisibility = Visibility.Collapsed;
                            UIRecOptions.Instance.NonRecordingCtrlsVisibility = Visibility.Visible;
                            UIRecOptions.Instance.NonRecordingCtrlsVisibilityStart = Visibility.Visible;
                            UIRecOptions.Instance.NonRecordingCtrlsVisibilityTool = Visibility.Visible;
                            ViewModelLocator.Instance.Main.MainRecControl.CurrentPageViewModel = ViewModelLocator.Instance.Main.MainRecControl.ScreenRecControl;
                            UIRecOptions.Instance.RaisePropertyChanged(nameof(UIRecOptions.NonRecordingCtrlsVisibility));
                        }
                        RecRegin.UpdateVisible();
                    });
            }
        }

        public ICommand RecordVedioWindowCommand
        {
            get
            {
                return new GalaSoft.MvvmLight.Command.RelayCommand<object>(
                    (param) =>
                    {
                        MainRecControl.IsModeSelectPage = false;
                        AppSettings.RecordingType = 0;
                        SetParaForRecord(AppSettings.RecordingType);
                        // Switches to window mode and video type unless both are already set. The
                        // window recording page is selected every time.
                        if (UIRecOptions.RegionMode != RecordModel.SupportedRegionMode.Window || RecordManager.RecordingType != RecordType.Vedio)
                        {
                            UIRecOptions.Instance.GameModeOn = false;
                            UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Window;

                            RecordManager.RecordingType = RecordType.Vedio;
                            UIRecOptions.Instance.RecordingCtrlsVisibility = Visibility.Collapsed;
                            UIRecOptions.Instance.NonRecordingCtrlsVisibility = Visibility.Visible;
                            UIRecOptions.Instance.NonRecordingCtrlsVisibilityStart = Visibility.Visible;
                            UIRecOptions.Instance.NonRecordingCtrlsVisibilityTool = Visibility.Visible;
                            UIRecOptions.Instance.RaisePropertyChanged(nameof(UIRecOptions.NonRecordingCtrlsVisibility));
                        }
                        ViewModelLocator.Instance.Main.MainRecControl.CurrentPageViewModel = ViewModelLocator.Instance.Main.MainRecControl.ScreenWindowRecControl;
                        RecRegin.ShowLockWindowTip = false;
                        RecRegin.UpdateVisible();
                        // LockWindowCommand runs unless IsNotLockWindow was set. The flag is
                        // cleared afterwards, so it suppresses locking only once.
                        if (!ViewModelLocator.Instance.Main.MainRecControl.IsNotLockWindow)
                        {
                            ViewModelLocator.Instance.Main.MainRecControl.ScreenWindowRecControl.LockWindowCommand.Execute(null);
                        }
                        ViewModelLocator.Instance.Main.MainRecControl.IsNotLockWindow = false;
                    });
            }
        }

        /// <summary>
        /// Sets the stored type to 3 without calling SetParaForRecord. Game mode and the game page
        /// are applied only when switching in, and the game engine is initialized once if not done
        /// yet.
        /// </summary>
        public ICommand RecordGameCommand
        {
            get
            {
                return new GalaSoft.MvvmLight.Command.RelayCommand(() =>
                {
                    MainRecControl.IsModeSelectPage = false;
                    AppSettings.RecordingType = 3;
                    if (RecordManager.RecordingType != RecordType.Game || !UIRecOptions.Instance.GameModeOn)
                    {
                        UIRecOptions.Instance.GameModeOn = true;

                        RecordManager.RecordingType = RecordType.Game;

                        UIRecOptions.Instance.RecordingCtrlsVisibility = Visibility.Collapsed;
                        UIRecOptions.Instance.NonRecordingCtrlsVisibility = Visibility.Visible;
                        UIRecOptions.Instance.NonRecordingCtrlsVisibilityStart = Visibility.Visible;
                        UIRecOptions.Instance.NonRecordingCtrlsVisibilityTool = Visibility.Visible;
                        ViewModelLocator.Instance.Main.MainRecControl.CurrentPageViewModel = ViewModelLocator.Instance.Main.MainRecControl.GameRecControl;
                        UIRecOptions.Instance.RaisePropertyChanged(nameof(UIRecOptions.NonRecordingCtrlsVisibility));
                    }
                    RecRegin.UpdateVisible();
                    if (!UIRecOptions.IsInitGame)
                    {
                        UIRecOptions.InitGameRecordingEnabled = false;
                        Rec.InitGame();
                    }
                }
                );
            }
        }

        /// <summary>
        /// Needs a usable webcam. If one is already previewing, IsWebcamEnable makes
        /// OnRecordWebcamEnableChanged skip its own close while the preview is shut down here. A
        /// fresh camera recording session is then started with normal parameters.
        /// </summary>
        public ICommand RecordWebcamCommand
        {
            get
            {
                return new GalaSoft.MvvmLight.Command.RelayCommand(
                    () =>
                    {
                        if (UIRecOptions.Instance.CanRecordWebcam)
                        {
                            AppSettings.RecordingType = 2;
                            if (ViewModelLocator.Instance.CameraPreview.IsVisible)
                            {
                                UIRecOptions.IsWebcamEnable = true;
                                ViewModelLocator.Instance.CameraPreview.CameraPreviewDialogWindow.Topmost = false;
                                CameraPreviewHelper.Close();
                                UIRecOptions.RecordWebcamEnabled = false;
                                UIRecOptions.Instance.RecordWebcamEnabled = false;
                            }
                            var cameraDataContext = new CameraRecordingViewModel();
                            SetParaForRecord(0);
                            // Picks the widest frame size, breaking ties by higher average FPS.
                            // With 1280x720 at 30 and 1920x1080 at 15, the 1920x1080 one is
                            // chosen. FirstOrDefault yields null when the device lists no
                            // properties.
                            UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty = UIRecOptions.Instance.SelectedWebCamDevice.DeviceProperties.OrderByDescending(o => o.FrameSize.Width).ThenByDescending(o => o.AverageFPS).FirstOrDefault();
                            WebcamModel.Instance.StartWebcamDevicePreview(WebcamModel.Instance.SelectedWebCamDevice, IntPtr.Zero, cameraDataContext);
                            RecordManager.RecordingType = RecordType.Camera;
                            // The main window goes to the tray because the camera recording window
                            // takes over. RecordingType is already Camera at this point, so the
                            // WindowVisibility setter keeps the window Hidden.
                            ViewModelLocator.Instance.Main.CloseToTray();
                            AppSettings.PreviewWebcamShape = 1;
                            RecRegin.UpdateVisible();
                            CameraRecordingWindowHelper.Show(cameraDataContext);
                            UIRecOptions.IsWebcamEnable = false;
                        }
                        else
                        {
                            // Without a webcam, a tip is shown and the menu index goes back to the
                            // previous entry. When that entry was 1, IsNotLockWindow is set first
                            // so that returning to it does not re-run the window lock once.
                            ViewModelLocator.Instance.Main.MainRecControl.AlreadyTip = Localization.Localization.Get("WebCamNone");
                            ViewModelLocator.Instance.Main.MainRecControl.AlreadyTipVisibility = Visibility.Visible;
                            if (ViewModelLocator.Instance.Main.MainRecControl.OldRecordMenuIndex == 1)
                                ViewModelLocator.Instance.Main.MainRecControl.IsNotLockWindow = true;
                            ViewModelLocator.Instance.Main.MainRecControl.RecordMenuIndex = ViewModelLocator.Instance.Main.MainRecControl.OldRecordMenuIndex;
                        }
                    }
                );
            }
        }
    }
}
