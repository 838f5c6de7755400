/*
 * Shows the signed-in user's avatar, name and an upgrade or renew button, or a login button when
 * nobody is signed in, and hides itself when App.IsWPS is false. It binds to itself so XAML can
 * use IsSubmenuOpen, whose setter reports an avatar click when the menu opens. On Loaded it
 * subscribes to WpsModel.UserInfoChanged and calls UpdateUserInfo once, which redraws from
 * WpsModel.UserInfo and WpsModel.IsVip. Buttons and menu items first record a behavior event
 * through WpsBehavior, then call WpsModel login, purchase or logout, or open a feedback page.
 */
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.WPS;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Interop;
using System.Windows.Media.Imaging;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// WpsUserInfoCtrl.xaml 的交互逻辑
    /// </summary>
    public partial class WpsUserInfoCtrl :UserControl, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        public void Notify(string propertyName)
        {
            // The delegate is copied first, so a handler removed between the null check and the
            // call cannot cause a null invocation.
            var handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
        }

        private bool isSubmenuOpen;
        public bool IsSubmenuOpen
        {
            get { return isSubmenuOpen; }
            set
            {
                // Only openings are reported. The old value is not compared, so every set to true
                // sends a report, even when the submenu is already open.
                if (value)
                {
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click,
                        "avatar");
                }

                isSubmenuOpen = value;
                Notify(nameof(IsSubmenuOpen));
            }
        }

        public WpsUserInfoCtrl()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
            // Making the control its own DataContext lets XAML bind to IsSubmenuOpen, and Notify
            // keeps those bindings current.
            DataContext = this;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            WpsModel.UserInfoChanged += () =>
            {
                // UpdateUserInfo changes UI elements, so the change callback goes through
                // SafeBeginInvokeCallback instead of calling it directly.
                this.SafeBeginInvokeCallback(UpdateUserInfo);
            };
            // Draws the current state at once instead of waiting for the first UserInfoChanged.
            UpdateUserInfo();
        }


        private void btnLogin_Click(object sender, RoutedEventArgs e)
        {
            WpsModel.Login();
        }

        private void btnBuy_Click(object sender, RoutedEventArgs e)
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "purchase");
            WpsModel.Purchase("header");
        }

        private void btnUserMore_Click(object sender, RoutedEventArgs e)
        {
            // Only opens popUserMore; miExit_Click closes it again before logging out.
            popUserMore.IsOpen = true;
        }

        private void miExit_Click(object sender, RoutedEventArgs e)
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.avatar, "logout");
            popUserMore.IsOpen = false;
            WpsModel.Logout();
        }

        /// <summary>
        /// Picks between the logged-out and logged-in layouts; a null UserInfo counts as logged
        /// out.
        /// </summary>
        private void UpdateUserInfo()
        {
            if (!App.IsWPS)
            {
                // Hidden rather than Collapsed, so the control keeps its layout space while
                // invisible.
                this.Visibility = Visibility.Hidden;
                return;
            }

            var userInfo = WpsModel.UserInfo;

             
            if (userInfo == null || !userInfo.login)
            {
                btnLogin.Visibility = Visibility.Visible;
                pnlLogined.Visibility = Visibility.Collapsed;
            }
            else
            {
                // GetHbitmap yields a GDI bitmap that CreateBitmapSourceFromHBitmap turns into a
                // WPF BitmapSource; a null avatar clears the image.
                imgAvatar.Source= userInfo.avatar == null ? null : Imaging.CreateBitmapSourceFromHBitmap(userInfo.avatar.GetHbitmap(), IntPtr.Zero, System.Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
                tbName.Text = userInfo.userName;
                // IsVip picks the label: renew membership for members, upgrade membership
                // otherwise.
                btnBuy.Tag = WpsModel.IsVip ? "续费会员" : "升级会员";

                btnLogin.Visibility = Visibility.Collapsed;
                pnlLogined.Visibility = Visibility.Visible;

                // When the trial save-file flag is set and the refreshed info shows a member,
                // SaveFileAction is raised on UIRecOptions.Instance.
                if (UIRecOptions.TrialSaveFileDialogShow && WpsModel.IsVip)
                {
                    UIRecOptions.Instance.RaiseEvent("SaveFileAction");
                }
            }
        }

        private void AudioRecord_Click(object sender, RoutedEventArgs e)
        {
            // Records a feedback entry from the avatar menu, then opens the feedback web page
            // through FileManager.OpenWebUrl.
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel,WpsSendKey.avatar,"feedback");
            FileManager.OpenWebUrl(
                "https://qa.wps.cn/feedback/front?product_name=%e5%b1%8f%e5%b9%95%e5%bd%95%e5%88%b6");
        }
    }
}
