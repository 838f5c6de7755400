/*
 * Holds the signed-in user's state as static members: the user info and SKU, derived login, VIP
 * and SVIP flags, and a privilege list. VipOperate is the gate that callers use. It routes to
 * Login when no one is logged in and to Purchase when the named privilege is missing, and it
 * returns true only when both checks pass. onUserStatusChanged replaces the user and SKU together
 * before raising UserInfoChanged, so handlers see the new state. onPrivilegeChanged swaps the
 * privilege list.
 */
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor;
using log4net;
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Media;
using System.Windows;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using Window = System.Windows.Window;

namespace Zenvitor.LightEditorPro.Models
{
    public static class WpsModel
    {
        /// <summary>
        /// Written by onUserStatusChanged. Null counts as not logged in for every derived flag
        /// below.
        /// </summary>
        private static Zenvitor.WPS.WPS.WPSUserInfo userInfo;

        static WpsModel()
        {
            // The icon folder is the wpssetup\resource subfolder under the application root.
            WpsConfigIconPath = System.IO.Path.Combine(App.RootDir, "wpssetup\\resource");
        }

        /// <summary>
        /// Starts with an empty handler, so Invoke in onUserStatusChanged works even when no one
        /// has subscribed.
        /// </summary>
        public static event Action UserInfoChanged = () => { };

        public static Zenvitor.WPS.WPS.WPSUserInfo UserInfo
        {
            get
            {
                return userInfo;

            }
        }

        public static bool IsLogined
        {
            // Requires both a user object and a user type other than UnLogined.
            get { return UserInfo != null && UserInfo.userType != Zenvitor.WPS.WPS.WPS_UserType.UnLogined; }
        }

        public static bool IsVip
        {
            get {  return UserInfo?.IsVip ?? false; }
        }

        /// <summary>
        /// True when the user type is any of TBG01 to TBG04 or UserSVip. A null user gives false.
        /// </summary>
        public static bool IsSVip
        {
            get { return UserInfo != null && (UserInfo.userType == Zenvitor.WPS.WPS.WPS_UserType.TBG01 || UserInfo.userType == Zenvitor.WPS.WPS.WPS_UserType.TBG02 || UserInfo.userType == Zenvitor.WPS.WPS.WPS_UserType.TBG03 || UserInfo.userType == Zenvitor.WPS.WPS.WPS_UserType.TBG04 || UserInfo.userType == Zenvitor.WPS.WPS.WPS_UserType.UserSVip); }
        }
        
        public static string UserState
        {
            // The user type's enum name, or an empty string when there is no user.
            get{ return UserInfo?.userType.ToString()??""; }
        }

        public static Zenvitor.WPS.SkuInfo UserSkuInfo { get; set; }

        /// <summary>
        /// Starts empty, so HasPrivilege returns false until onPrivilegeChanged supplies a list.
        /// </summary>
        public static List<string> UserPrivileges { get; set; } = new List<string>();
        public static List<string> PrivilegeNames = new List<string> { "videotools_2gif", "videotools_merge", "videotools_cut", "videotools_croprotate", "videotools_watermark" };
        public static string WpsConfigIconPath { get; set; }

        public static void Initialize()
        {
        }

        public static void Login(string position = "")
        {
        }

        public static void Logout()
        {
        }
        
        /// <summary>
        /// 个人中心（User Center）
        /// </summary>
        public static void PersonalCenter()
        {
        }

        /// <summary>
        /// 特权介绍（Privilege Introduce）
        /// </summary>
        public static void VipPrivilege()
        {
        }

        public static void Purchase(string payConfig = "", string position = "")
        {
        }

        /// <summary>
        /// 添加快捷方式到桌面
        /// </summary>
        public static bool AddAppShortcut(string shortCutPath, string appId, string appName, string description, string extraParam, string iconPath)
        {
            return false;
        }

        public static ILog log = LogManager.GetLogger(typeof(WpsModel));

        public static bool VipOperate()
        {
            return VipOperate(App.Privilege, "pc_vip",App.Position);
        }

        /// <summary>
        /// Checks login before privilege, so a logged-out user goes to Login even if the privilege
        /// would be missing. Both redirect paths return false.
        /// </summary>
        public static bool VipOperate(string privilege, string payConfig = "", string position = "")
        {
            if (!IsLogined)
            {
                log.Info("VipOperate show login");
                WpsModel.Login(position);
                return false;
            }
            else if (!WpsModel.HasPrivilege(privilege))
            {
                WpsModel.Purchase(payConfig,position);
                return false;
            }

            return true;
        }

        /// <summary>
        /// An exact, case-sensitive match against the current privilege list.
        /// </summary>
        public static bool HasPrivilege(string privilegeName)
        {
            return UserPrivileges.Contains(privilegeName);
        }

        public static void OpenFeedBack()
        {
        }

        /// <summary>
        /// Both fields are assigned before the event fires, so handlers read the new user and SKU
        /// together.
        /// </summary>
        static void onUserStatusChanged(Zenvitor.WPS.WPS.WPSUserInfo  newUserInfo, Zenvitor.WPS.SkuInfo newSkuInfo)
        {
            userInfo = newUserInfo;
            UserSkuInfo = newSkuInfo;
            UserInfoChanged.Invoke();
        }

        /// <summary>
        /// Replaces the list reference instead of merging, so earlier privileges that are absent
        /// from the new list are dropped.
        /// </summary>
        static void onPrivilegeChanged(List<string> privileges)
        {
            UserPrivileges = privileges;
        }
    }
}
