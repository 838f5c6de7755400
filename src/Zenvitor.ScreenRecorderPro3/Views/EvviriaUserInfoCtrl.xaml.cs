/*
 * User-account panel that binds to itself and switches between a login button and a logged-in view
 * showing the avatar and name. On load it subscribes to EvviriaModel.UserInfoChanged and refreshes
 * at once. Every later change to the user info runs UpdateUserInfo again. The login, buy and
 * logout clicks forward to EvviriaModel, while the more button opens a popup holding the logout
 * item.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using Zenvitor.Evviria;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// foxit注册登录面板
    /// </summary>
    public partial class EvviriaUserInfoCtrl : INotifyPropertyChanged
    {
        private bool isSubmenuOpen;
        private ILog log = LogManager.GetLogger(typeof(EvviriaUserInfoCtrl));

        public EvviriaUserInfoCtrl()
        {
            InitializeComponent();
            Loaded += OnLoaded;
            // Makes XAML bindings resolve against this control's own properties, such as
            // IsSubmenuOpen.
            DataContext = this;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // The subscription is made on each Loaded, and the handler runs UpdateUserInfo.
            EvviriaModel.UserInfoChanged += () => { UpdateUserInfo(); };
            // An initial refresh, so the panel shows the current login state without waiting for
            // the event.
            UpdateUserInfo();
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public void Notify(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public bool IsSubmenuOpen
        {
            get => isSubmenuOpen;
            set
            {
                isSubmenuOpen = value;
                // Notification is raised on every set, even when the value has not changed.
                Notify("IsSubmenuOpen");
            }
        }

        /// <summary>
        /// 登录按钮的点击
        /// </summary>
        private void btnLogin_Click(object sender, RoutedEventArgs e)
        {
            EvviriaModel.Login();
        }

        /// <summary>
        /// 点击购买会员按钮
        /// </summary>
        private void btnBuy_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A null or empty EvviriaBuyParm falls back to
                // BehaviorStatistics.GetEvviriaBuyParam().
                EvviriaModel.Purchase(String.IsNullOrEmpty(ViewModelLocator.Instance.Main.EvviriaBuyParm)
                    ? BehaviorStatistics.GetEvviriaBuyParam()
                    : ViewModelLocator.Instance.Main.EvviriaBuyParm);
            }
            catch (Exception exception)
            {
                // Only the message is logged. A failure while reading the buy parameter or calling
                // Purchase leaves the click with no further effect.
                log.ErrorFormat("btnBuy_Click: {0}.", exception.Message);
            }
        }

        /// <summary>
        /// 点击更多按钮
        /// </summary>
        private void btnUserMore_Click(object sender, RoutedEventArgs e)
        {
            popUserMore.IsOpen = true;
        }

        /// <summary>
        /// 点击退出登录
        /// </summary>
        private void miExit_Click(object sender, RoutedEventArgs e)
        {
            // The popup is closed before logging out, so the menu does not stay open over the
            // logged-out view.
            popUserMore.IsOpen = false;
            EvviriaModel.Logout();
        }

        /// <summary>
        /// 更新用户信息
        /// </summary>
        private void UpdateUserInfo()
        {
            if (!App.IsEvviria)
            {
                // Hidden rather than Collapsed, so the control still occupies its layout space.
                this.Visibility = Visibility.Hidden;
                return;
            }

            EvviriaDLL.EvviriaUserInfo userInfo = EvviriaModel.UserInfo;

            // A null user-info object is treated the same as a logged-out user.
            if (userInfo == null || !userInfo.login)
            {
                // UI changes in both branches go through Dispatcher.Invoke, which runs them on the
                // control's UI thread whichever thread raised UserInfoChanged.
                this.Dispatcher.Invoke(() =>
                {
                    btnLogin.Visibility = Visibility.Visible;
                    pnlLogined.Visibility = Visibility.Collapsed;
                });
            }
            else
            {
                this.Dispatcher.Invoke(() =>
                {
                    // The GDI avatar bitmap is converted into a WPF ImageSource through its
                    // HBITMAP. A null avatar clears the image.
                    imgAvatar.Source = (ImageSource)(userInfo.avatar == null ? null : Imaging.CreateBitmapSourceFromHBitmap(userInfo.avatar.GetHbitmap(), IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions()));
                tbName.Text = userInfo.userName;
                btnLogin.Visibility = Visibility.Collapsed;
                pnlLogined.Visibility = Visibility.Visible;
                });
            }
        }
    }
}
