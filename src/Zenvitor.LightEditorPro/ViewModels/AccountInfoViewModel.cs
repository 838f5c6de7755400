/*
 * Shows the signed-in account in the UI: login and activation state, expiry text, nickname, avatar
 * and point balance, read from Passport.Instance and VipInfo. InitCommNative subscribes to
 * Passport's login and activation events, then loads everything through UpdateUserInfo, which ends
 * by calling RefreshPoint. The command overrides close the account popup before opening Passport
 * windows or a purchase. Points are fetched on a background task and written back on the UI
 * dispatcher, and IsRefresh keeps refreshes from overlapping.
 */
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Models;
using log4net;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media.Imaging;
using CommandBase = GalaSoft.MvvmLight.Command.RelayCommand;
using ViewModelBase = GalaSoft.MvvmLight.ViewModelBase;

namespace Zenvitor.LightEditorPro.ViewModels
{
    internal class AccountInfoViewModel : AccountViewModelBase
    {
        public bool IsActive
        {
            get
            {
                return isActive;
            }
            set
            {
                Set(() => IsActive, ref isActive, value);
            }
        }

        public string ExpireDate
        {
            get
            {
                return expireDate;
            }
            set
            {
                Set(() => ExpireDate, ref expireDate, value);
            }
        }

        public long Point
        {
            get
            {
                return point;
            }
            set
            {
                Set(() => Point, ref point, value);
            }
        }

        public bool IsRefresh { get; set; } = false;

        private bool isActive = false;
        private string expireDate = "";
        private long point = 0;

        public AccountInfoViewModel():base()
        {
        }

        public async void InitCommNative()
        {
            Passport.Instance.OnPassportLoginedStatusChanged += Instance_OnPassportLoginedStatusChanged;
            Passport.Instance.OnPassportActivatedStatusChanged += Instance_OnPassportActivatedStatusChanged;

            await UpdateUserInfo();
        }

        /// <summary>
        /// Reacts to activation changes only: it refreshes IsActive and the expiry text and leaves
        /// login, name and avatar as they are. Lifetime accounts show the localized LifeTime text
        /// instead of a date.
        /// </summary>
        private void Instance_OnPassportActivatedStatusChanged(Passport sender, EventArgs e)
        {
            IsActive = Passport.Instance.IsActive;
            if (Passport.Instance.IsLifeTime)
            {
                ExpireDate = CommUtilities.Native.Lang.Get("LifeTime", false, false);
            }
            else
                ExpireDate = Passport.Instance.ExpireDate;
        }

        /// <summary>
        /// A login status change reloads every account field, including avatar and points.
        /// </summary>
        private async void Instance_OnPassportLoginedStatusChanged(Passport sender, EventArgs e)
        {
            await UpdateUserInfo();
        }

        protected override void ExitCommandImpl()
        {
            Passport.Instance.AccountLogout();
            IsPopOpen = false;
        }

        protected override void LoginCommandImpl()
        {
            // The popup is closed before the login window is shown through Dialog.Invoke.
            IsPopOpen = false;
            RecCloud.CustomControl.BaseDialogs.Dialog.Invoke(() =>
            {
                Passport.Instance.ShowLoginWindow(false, false, false);
            }, 145);
        }

        protected override async void OpenVipCommandImpl(string position)
        {
            IsPopOpen = false;
            VipInfo.DoPurchase("account");
            await VipInfo.IsPurchased();
        }

        protected override void PersonalCenterCommandImpl()
        {
            IsPopOpen = false;
            RecCloud.CustomControl.BaseDialogs.Dialog.Invoke(() =>
            {
                Passport.Instance.ShowAccountWindow(false);
            }, 145);
        }

        /// <summary>
        /// Login, activation and expiry are read first; name and avatar are loaded only when logged
        /// in.
        /// </summary>
        protected override async System.Threading.Tasks.Task UpdateUserInfo()
        {
            IsLogin = Passport.Instance.IsLogin;
            IsActive = Passport.Instance.IsActive;
            ExpireDate = Passport.Instance.IsLifeTime ? CommUtilities.Native.Lang.Get("LifeTime", false, false) : Passport.Instance.ExpireDate;

            if (IsLogin)
            {
                UserName = Passport.Instance.NickName;

                // A non-empty result is used as the avatar image URI; an empty or null result
                // falls back to the "defult-login" SVG from ImageResFileHelper.
                string userAvatar = await Passport.Instance.UpdateUserAvatarAsyncR();
                if (!string.IsNullOrEmpty(userAvatar))
                {
                    ImageData = new BitmapImage(new Uri(userAvatar));
                }
                else
                {
                    //加载默认头像
                    ImageData = ImageResFileHelper.GetSvgImage("defult-login");
                }

            }
            else
            {
                // When logged out, name and avatar are cleared so no earlier user's details
                // remain.
                UserName = "";
                ImageData = null;
            }

            RefreshPoint();
        }

        public void RefreshPoint()
        {
            // IsRefresh is set before the task starts and cleared after Point is written, so a
            // call made during a running refresh returns at once.
            if (IsRefresh)
            {
                return;
            }

            ExpireDate = Passport.Instance.IsLifeTime ? CommUtilities.Native.Lang.Get("LifeTime", false, false) : Passport.Instance.ExpireDate;
            IsRefresh = true;
            _ = Task.Run(async () =>
            {
                // The balance stays 0 when not logged in or when account or points data are
                // missing; otherwise it is Permanent plus Bonus, e.g. 100 and 20 give 120.
                long currentPoint = 0;
                if (VipInfo.IsLogin) {
                    await VipInfo.RefreshActiveInfo();
                    if (VipInfo.RecCloudAccountInfo != null && VipInfo.RecCloudAccountInfo.Points != null)
                    {
                        currentPoint = ((VipInfo.RecCloudAccountInfo?.Points?.Permanent ?? 0) + (VipInfo.RecCloudAccountInfo?.Points?.Bonus ?? 0));
                    }
                }
                
                // The task runs off the UI thread, so the bound Point property is set through the
                // application dispatcher.
                Application.Current.Dispatcher.Invoke(() =>
                {
                    Point = currentPoint;
                });
                IsRefresh = false;
            });
        }

        public static ILog log = LogManager.GetLogger(typeof(AccountInfoViewModel));
    }
}
