using System;
using System.Windows;
using static Zenvitor.CommUtilities.Utils;
using Zenvitor.Evviria;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    static class EvviriaModel
    {
        public static event Action UserInfoChanged = () => { };

        private static EvviriaDLL.EvviriaUserInfo userInfo;
        public static EvviriaDLL.EvviriaUserInfo UserInfo
        {
            get { return userInfo; }
        }

        /// <summary>
        /// Logged in only when user info exists and its login flag is set.
        /// </summary>
        public static bool IsLogined
        {
            get { return userInfo != null && userInfo.login; }
        }

        public static bool IsVip
        {
            get { return userInfo?.IsVip ?? false; }
        }

        /// <summary>
        /// Needs MainWindow.Instance to exist because its handle is passed in; the helper path is
        /// Base64-encoded.
        /// </summary>
        public static void Initialize()
        {
            string pathHelper = AppDomain.CurrentDomain.BaseDirectory + "EvviriaREC.exe";
            EvviriaDLL.OnUserStatusChanged += OnUserStatusChanged;
            EvviriaDLL.Init("EvviriaREC", Base64.Encode(pathHelper), MainWindow.Instance.Handle);
        }

        public static void Login()
        {
            EvviriaDLL.Login(MainWindow.Instance.Handle);
        }

        public static void Logout()
        {
            EvviriaDLL.Logout(MainWindow.Instance.Handle);
        }

        public static void Purchase(string position)
        {
            EvviriaDLL.Purchase(MainWindow.Instance.Handle, position);
        }

        public static void PreTranslateMessage(IntPtr pMsg)
        {
            EvviriaDLL.PreTranslateMessage(pMsg);
        }

        /// <summary>
        /// Replaces the cached user info and notifies subscribers on whatever thread raises the
        /// callback.
        /// </summary>
        private static void OnUserStatusChanged(EvviriaDLL.EvviriaUserInfo newUserInfo)
        {
            userInfo = newUserInfo;
            UserInfoChanged();
        }

        public static ILog log = LogManager.GetLogger(typeof(RecordManager));
    }
}
