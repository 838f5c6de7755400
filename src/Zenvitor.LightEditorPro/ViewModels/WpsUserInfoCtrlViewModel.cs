/*
 * Shows the user's account state: login, name, avatar, VIP levels and SKU badge data, all mirrored
 * from the static WpsModel. Its commands forward login, logout, account pages and purchases back
 * to WpsModel. The constructor subscribes to WpsModel.UserInfoChanged and also loads once. Each
 * refresh is queued onto the application dispatcher, so bound properties are set on the UI thread.
 * The exit, purchase and icon commands close the pop-up before calling WpsModel.
 */
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Views;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media.Imaging;

namespace Zenvitor.LightEditorPro.ViewModels
{
    public class WpsUserInfoCtrlViewModel : ViewModelBase
    {
        public static log4net.ILog log = log4net.LogManager.GetLogger(typeof(WpsUserInfoCtrlViewModel));

        private string userName="";
        private bool isVip=false;
        private bool isSVip=false;
        private bool isLogin = false;
        private bool isPopOpen = false;
        private BitmapSource dmageData = null;
        /// <summary>
        /// Created once and updated field by field in updataInfo rather than replaced, so the
        /// SkuInfo setter raises no notice from there.
        /// </summary>
        private WpsSkuInfo skuInfo=new WpsSkuInfo();
        public string QuestionnaireUrl { get; set; } 
        public string UserName
        {
            get { return userName; }
            set { Set(ref userName, value); }
        }
        public bool IsVip
        {
            get { return isVip; }
            set { Set(ref isVip, value); }
        }

        public bool IsSVip
        {
            get { return isSVip; }
            set { Set(ref isSVip, value); }
        }
        public bool IsLogin
        {
            get { return isLogin; }
            set { Set(ref isLogin, value); }
        }

        public bool IsPopOpen {
            get { return isPopOpen; }
            set { Set(ref isPopOpen, value); }
        }

        public BitmapSource ImageData
        {
            get { return dmageData; }
            set {
                Set(ref dmageData, value);
            }
        }

        public WpsSkuInfo SkuInfo
        {
            get { return skuInfo; }
            set { Set(ref skuInfo, value); }
        }

        public ICommand LoginCommand { get; private set; }

        public ICommand PersonalCenterCommand { get; private set; }

        public ICommand VipPrivilegeCommand { get; private set; }

        public ICommand OpenVipCommand { get; private set; }

        public ICommand OpenSVipCommand { get; private set; }

        public ICommand ExitCommand { get; private set; }


        public ICommand VipIconCommand { get; private set; }

        public ICommand SVipIconCommand { get; private set; }

        public WpsUserInfoCtrlViewModel()
        {
            LoginCommand = new RelayCommand(() => LoginCommandImpl());
            PersonalCenterCommand = new RelayCommand(() => PersonalCenterCommandImpl());
            VipPrivilegeCommand = new RelayCommand(() => VipPrivilegeCommandImpl());
            ExitCommand = new RelayCommand(() => ExitCommandImpl());
            OpenVipCommand = new RelayCommand<string>((o) => OpenVipCommandImpl(o));
            OpenSVipCommand = new RelayCommand<string>((o) => OpenSVipCommandImpl(o));
            VipIconCommand = new RelayCommand<string>((o) => VipIconCommandImpl(o));
            SVipIconCommand = new RelayCommand<string>((o) => SVipIconCommandImpl(o));
            // The handler covers later changes, and the direct call loads the current state
            // without waiting for one.
            WpsModel.UserInfoChanged += () => UpdateUserInfo();
            UpdateUserInfo();
        }

        private void LoginCommandImpl()
        {          
            WpsModel.Login("titlebar_icon");
        }

        private void PersonalCenterCommandImpl()
        {
            WpsModel.PersonalCenter();
        }

        private void VipPrivilegeCommandImpl()
        {
            WpsModel.VipPrivilege();
        }

        /// <summary>
        /// Closes the pop-up before logging out.
        /// </summary>
        private void ExitCommandImpl()
        {
            IsPopOpen = false;
            WpsModel.Logout();          
        }


        private void OpenVipCommandImpl(string position)
        {
            IsPopOpen = false;
            WpsModel.Purchase("pc_vip", position);
        }

        private void OpenSVipCommandImpl(string position)
        {
            IsPopOpen = false;
            WpsModel.Purchase("pc_svip", position);
        }

        /// <summary>
        /// A non-empty Sku opens the privilege page; otherwise a "pc_vip" purchase starts with the
        /// given position.
        /// </summary>
        private void VipIconCommandImpl(string position)
        {
            IsPopOpen = false;
            if (!string.IsNullOrEmpty(SkuInfo.Sku))
                WpsModel.VipPrivilege();
            else
                WpsModel.Purchase("pc_vip", position);
        }

        /// <summary>
        /// Decided by IsSVip rather than by SKU data, unlike the VIP icon command.
        /// </summary>
        private void SVipIconCommandImpl(string position)
        {
            IsPopOpen = false;
            if(IsSVip)
                WpsModel.VipPrivilege();
            else
                WpsModel.Purchase("pc_svip", position);
        }

        private void UpdateUserInfo()
        {
            // BeginInvoke queues the refresh and returns at once, so the caller doesn't wait for
            // the UI thread.
            Application.Current.Dispatcher.BeginInvoke(new System.Action(() =>
            {
                updataInfo();
            }));
        }

        private void updataInfo()
        {
            try
            {
                var userInfo = WpsModel.UserInfo;
                // Logs whether user info is missing, and its login flag, before any state changes.
                log.Info(string.Format("m_userInfo:isnull:{0},isLogin:{1}", userInfo==null, userInfo!=null?userInfo.login:false));
                // A null object or a false login flag both reset to the signed-out state;
                // ImageData and SkuInfo keep their previous values.
                if (userInfo?.login == false || userInfo == null)
                {
                    IsLogin = false;
                    this.IsVip = false;
                    this.IsSVip = false;
                    this.UserName = "";                   
                }
                else
                {
                    IsLogin = true;
                    if (userInfo.avatar!=null)
                    {
                        // Converts the avatar's GDI bitmap handle into a WPF BitmapSource; with no
                        // avatar the previous image stays.
                        this.ImageData = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(userInfo.avatar.GetHbitmap(), IntPtr.Zero, Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
                    }
                    this.UserName = userInfo.userName;
                    this.IsVip = WpsModel.IsVip;
                    this.IsSVip = WpsModel.IsSVip;
                    // When UserSkuInfo is null, skuInfo keeps its old values.
                    if (WpsModel.UserSkuInfo!=null)
                    {
                        skuInfo.Sku = WpsModel.UserSkuInfo.Sku;
                        skuInfo.BadgeVisible = WpsModel.UserSkuInfo.BadgeVisible;
                        // Badge icon files are resolved under WpsConfigIconPath; without a badge
                        // the icons and the name are cleared.
                        if(WpsModel.UserSkuInfo.Badge!=null)
                        {
                            skuInfo.BadgeIcon = ImageResFileHelper.GetSvgImage(Path.Combine(WpsModel.WpsConfigIconPath, WpsModel.UserSkuInfo.Badge.Icon));
                            skuInfo.BadgeHoverIcon = ImageResFileHelper.GetSvgImage(Path.Combine(WpsModel.WpsConfigIconPath, WpsModel.UserSkuInfo.Badge.HoverIcon));
                            skuInfo.BadgeClickIcon = ImageResFileHelper.GetSvgImage(Path.Combine(WpsModel.WpsConfigIconPath, WpsModel.UserSkuInfo.Badge.ClickIcon));
                            skuInfo.BadgeName = WpsModel.UserSkuInfo.Badge.Name;
                        }
                        else
                        {
                            skuInfo.BadgeIcon = null;
                            SkuInfo.BadgeHoverIcon = null;
                            SkuInfo.BadgeClickIcon = null;
                            skuInfo.BadgeName = "";
                        }
                        skuInfo.TitleUpgrateVipVisible = WpsModel.UserSkuInfo.TitleUpgrateVipVisible;
                        skuInfo.TitleUpgrateVipText = WpsModel.UserSkuInfo.TitleUpgrateVipText;
                        skuInfo.ExplainText = WpsModel.UserSkuInfo.ExplainText;
                        skuInfo.GuideText = WpsModel.UserSkuInfo.GuideText;
                        skuInfo.ButtonUpgrateVipText = WpsModel.UserSkuInfo.ButtonUpgrateVipText;
                    }                   
                }
            }
            catch (Exception eve)
            {
                // Failures are logged and swallowed, so properties set before the error keep their
                // new values.
                log.Info(string.Format("updataInfo:{0}", eve));
            }
        }
    }
}
