/*
 * Holds static configuration and entry points for the trial reminder window. Hosts set texts,
 * colors, flags and tip lists here before opening it. TrialReminderWindow reads most of these
 * settings while it is being constructed, so changes made while a window is open do not reach that
 * window. ShowDialog and Show keep at most one window open through the shared showingWindow field.
 * The window reports button clicks back through RaiseActionEvent, which forwards them to the
 * OnRegister, OnBuyNow and OnLogin events.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using Zenvitor.UI.Prompts.Views;

namespace Zenvitor.UI.Prompts.Trial
{
    /// <summary>
    /// 试用提醒
    /// </summary>
    public class TrialReminder
    {
        /// <summary>
        /// 头部文本
        /// </summary>
        public static string HeaderText { get; set; }

        /// <summary>
        /// 标题文本
        /// </summary>
        public static string TitleText { get; set; }

        /// <summary>
        /// 头部图标
        /// </summary>
        public static ImageSource HeaderIcon { get; set; }
        
        /// <summary>
        /// 是否显示vip
        /// </summary>
        public static bool ShowVIPIcon { get; set; } = true;

        /// <summary>
        /// 圆角大小
        /// </summary>
        public static double CornerRadius { get; set; } = 12;

        /// <summary>
        /// 权限说明-显示注册按钮
        /// </summary>
        public static bool ShowRegister { get; set; } = true;

        /// <summary>
        /// 权限说明-显示订单
        /// </summary>
        public static bool ShowOrder { get; set; } = true;

        /// <summary>
        /// 权限说明-订单显示备注
        /// </summary>
        public static bool ShowOrderFoot { get; set; } = true;

        /// <summary>
        /// 权限说明-自由版显示备注
        /// </summary>
        public static bool ShowFreeFoot { get; set; } = true;

        /// <summary>
        /// 权限说明-需要续订
        /// </summary>
        public static bool NeedRenew { get; set; } = false;

        /// <summary>
        /// 权限说明-需要购买专业版
        /// </summary>
        public static bool NeedGetVIP { get; set; } = false;

        /// <summary>
        /// 权限说明-显示登录按钮
        /// </summary>
        public static bool ShowLogin { get; set; } = false;

        /// <summary>
        /// 显示充填的提示
        /// </summary>
        public static bool ShowDefaltTips { get; set; } = true;

        /// <summary>
        /// 头部背景色
        /// </summary>
        public static Color HeaderBackgroud { get; set; } = Color.FromRgb(0x33, 0x33, 0x33);

        /// <summary>
        /// 头部文字颜色
        /// </summary>
        public static Color HeaderForegroud { get; set; } = Color.FromRgb(0xDD, 0xDD, 0xDD);

        /// <summary>
        /// 标题文字颜色
        /// </summary>
        public static Color TitleForegroud { get; set; } = Color.FromRgb(0xDD, 0xDD, 0xDD);

        /// <summary>
        /// 头部底部分隔线颜色
        /// </summary>
        public static Color HeaderBottomSeperator { get; set; } = Colors.Black;     
        
        /// <summary>
        /// 游客提示颜色
        /// </summary>
        public static Color GuestTitleForeground { get; set; } = Colors.White;
        
        /// <summary>
        /// 底部文字颜色
        /// </summary>
        public static Color FootForeground { get; set; } = Color.FromRgb(0xCC, 0xCC, 0xCC);

        /// <summary>
        /// 底部高亮文字颜色
        /// </summary>
        public static Color FootHighlightForeground { get; set; } = Color.FromRgb(0x3D, 0xD0, 0xEE);

        /// <summary>
        /// 主体背景颜色
        /// </summary>
        public static Color BodyBackgroud { get; set; } = Color.FromRgb(0x22, 0x22, 0x22);

        /// <summary>
        /// 页面背景
        /// </summary>
        public static Color PageBackgroud { get; set; } = Color.FromRgb(0x33, 0x33, 0x33);

        /// <summary>
        /// 页面 tips 有效的前景色
        /// </summary>
        public static Color PageForegroundValid
        {
            // Setting the same color does nothing; a different color is stored and a brush is
            // built for it.
            get => pageForegroundValid; set
            {
                if (pageForegroundValid != value)
                {
                    pageForegroundValid = value;
                    pageForegroundValidBrush = new SolidColorBrush(pageForegroundValid);
                }   
            }
        }

        /// <summary>
        /// Builds a new SolidColorBrush from the current color on every read, so each caller gets a
        /// brush matching the latest color.
        /// </summary>
        internal static Brush PageForegroundValidBrush => new SolidColorBrush(pageForegroundValid);

        /// <summary>
        /// 页面 tips 无效的前景色
        /// </summary>
        public static Color PageForegroundInvalid
        {
            // Works like PageForegroundValid: only a changed color is stored and given a new
            // brush.
            get => pageForegroundInvalid; set
            {
                if (pageForegroundInvalid != value)
                {
                    pageForegroundInvalid = value;
                    pageForegroundInvalidBrush = new SolidColorBrush(pageForegroundInvalid);
                }
            }
        }

        /// <summary>
        /// Like PageForegroundValidBrush, this returns a fresh brush for the current color on every
        /// read.
        /// </summary>
        internal static Brush PageForegroundInvalidBrush => new SolidColorBrush(pageForegroundInvalid);

        /// <summary>
        /// 页面文本阴影透明度
        /// </summary>
        public static float PageShadowFactor
        {
            get => pageShadowFactor;
            // Clamps the value into the range 0 to 1. For example, 1.5 stores 1.0, -0.3 stores
            // 0.0, and 0.5 is kept.
            set => pageShadowFactor = value > 1.0f ? 1.0f : (value < 0.0f ? 0.0f : value);
        }


        #region Operator Event

        /// <summary>
        /// Names the button that was clicked in the window; RaiseActionEvent maps each value to one
        /// of the three events below.
        /// </summary>
        internal enum ActionType
        {
            Register, BuyNow, Login
        }

        /// <summary>
        /// 点击注册按钮
        /// </summary>
        public static event Action<Window> OnRegister = (Window a) => { };

        /// <summary>
        /// 点击购买按钮
        /// </summary>
        public static event Action<Window> OnBuyNow = (Window a) => { };

        /// <summary>
        /// 点击登录按钮
        /// </summary>
        public static event Action<Window> OnLogin = (Window a) => { };

        #endregion

        #region Trial Tips

        /// <summary>
        /// 非会员 tips 说明列表
        /// </summary>
        public static List<TrialTip> NonTips { get; set; }

        /// <summary>
        /// 自由版 tips 说明列表
        /// </summary>
        public static List<TrialTip> FreeTips { get; set; }

        /// <summary>
        /// vip 自动续费 tips 列表
        /// </summary>
        public static List<TrialTip> VipTips { get; set; }

        #endregion

        #region Show Interface

        /// <summary>
        /// 打开试用提醒对话框
        /// </summary>
        /// <param name="owner">拥有者句柄</param>
        public static void ShowDialog(IntPtr owner)
        {
            // Opens the dialog without a loaded handler; IntPtr.Zero as owner centers it on the
            // screen.
            ShowDialog(owner, null);
        }

        /// <summary>
        /// 打开试用提醒对话框
        /// </summary>
        /// <param name="owner">拥有者句柄</param>
        /// <param name="windowLoadedEventHanler">窗口加载完成事件</param>
        public static void ShowDialog(IntPtr owner, RoutedEventHandler windowLoadedEventHanler)
        {
            // A call made while a reminder is already open only brings that window to the front
            // and returns at once, even from this modal path.
            if (showingWindow != null)
            {           
                showingWindow.Activate();
                return;
            }
            showingWindow = new TrialReminderWindow();
            if (windowLoadedEventHanler != null)
            {
                // This handler is added after the window's own OnLoaded, so it runs after the
                // login panel and page buttons are set up.
                showingWindow.Loaded += windowLoadedEventHanler;
            }
            // With a native owner handle the dialog is owned by that window and centered on it;
            // otherwise it is centered on the screen.
            if (owner != IntPtr.Zero)
            {
                showingWindow.SetOwner(owner);
                showingWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            }
            else
            {
                showingWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen;
            }
            // Host tips are merged into the default lists the constructor already set; AddTrialTip
            // decides where each one goes.
            showingWindow.AddTrialTips(NonTips, FreeTips, VipTips);

            // The owner stays disabled for the whole modal run and is re-enabled after ShowDialog
            // returns, which happens once the window has closed.
            WindowExt.EnableWindow(owner, false);
            showingWindow.ShowDialog();
            WindowExt.EnableWindow(owner, true);
            // The field is cleared only after closing, so the next call creates a new window with
            // the current settings.
            showingWindow = null;
        }


        /// <summary>
        /// 打开试用提醒窗口
        /// </summary>
        public static void Show()
        {
            // Opens the non-modal window without a loaded handler.
            Show(null);
        }

        /// <summary>
        /// 打开试用提醒窗口
        /// </summary>
        /// <param name="windowLoadedEventHanler">窗口加载完成事件</param>
        public static void Show(RoutedEventHandler windowLoadedEventHanler)
        {
            if (showingWindow != null)
            {
                showingWindow.Activate();
                return;
            }
            showingWindow = new TrialReminderWindow();
            if (windowLoadedEventHanler != null)
            {
                showingWindow.Loaded += windowLoadedEventHanler;
            }
            // This path sets no owner, and the call returns as soon as the window appears.
            showingWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen;
            showingWindow.AddTrialTips(NonTips, FreeTips, VipTips);
            // Show does not wait for the window, so the Closed handler clears the shared field.
            // Without it, later calls would keep activating a closed window.
            showingWindow.Closed += (o, e) =>showingWindow = null;
            showingWindow.Show();
        }

        internal static void RaiseActionEvent(ActionType actionType, TrialReminderWindow window)
        {
            // The window passes itself so handlers receive the reminder that was clicked. Each
            // event starts with a no-op handler, so raising it works with no subscribers.
            if(actionType == ActionType.Register)
            {
                OnRegister(window);
            }
            else if (actionType == ActionType.BuyNow)
            {
                OnBuyNow(window);
            }
            else if (actionType == ActionType.Login)
            {
                OnLogin(window);
            }
        }

        #endregion

        /// <summary>
        /// Brush fields that the color setters refresh whenever a page tip color changes.
        /// </summary>
        static Brush pageForegroundValidBrush;
        static Brush pageForegroundInvalidBrush;

        /// <summary>
        /// Backing values for the page tip colors and shadow factor; the public properties read and
        /// write these values.
        /// </summary>
        static Color pageForegroundValid = Colors.White;
        static Color pageForegroundInvalid = Color.FromRgb(0x55, 0x55, 0x55);
        static float pageShadowFactor = 0.2f;

        /// <summary>
        /// Refers to the reminder window that is currently open, or is null. Show and ShowDialog
        /// check it to keep a single window.
        /// </summary>
        static TrialReminderWindow showingWindow = null;      
    }
}
