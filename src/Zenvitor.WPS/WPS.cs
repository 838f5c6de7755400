/*
 * Wraps a native account library through P/Invoke behind one static class that holds all shared
 * state in static fields. Init loads the SKU display config, registers six native callbacks that
 * all run onUserStatusChangedCallback, and then runs that handler once itself. The handler copies
 * the native login record into a fresh WPSUserInfo, picks the SkuInfo to show from the merchandise
 * list, and raises OnUserStatusChanged. It then requests privileges, whose async reply raises
 * OnPrivilegeChanged. Login, Logout, Purchase and the web-page methods first check the login state
 * through OperateLogininfo. Track sends usage events to a log service once InitReportZenvitor has
 * turned reporting on.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using log4net;

namespace Zenvitor.WPS
{
    public static class WPS
    {
        /// <summary>
        /// With no MarshalAs on the return, the bool result is read as a 4-byte Win32 BOOL, so any
        /// nonzero value counts as true.
        /// </summary>
        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        static extern bool wa_addAppShortcut(string shortCutPath, string appId,string appName, string description, string extraParam, string iconPath);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        static extern void wa_runWpsApp(string appId, string runSource, string runParam);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        static extern void wa_init(string wchar_t);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_onUserinfoChanged(WPS_USERCHANGED_FUNC callback);
        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_onThumbnailChanged(WPS_USERCHANGED_FUNC callback);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_onLogin(WPS_USERCHANGED_FUNC callback);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        static extern void wa_setCommonParams(string component, string csource);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_onLogout(WPS_USERCHANGED_FUNC callback);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_onUserVipStatusChanged(WPS_USERCHANGED_FUNC callback);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_login();

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        static extern void wa_open_feedback(string productId, string productName, string appName);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_logout();

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        private static extern void wa_loginEx(string wchar_t);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        private static extern void wa_purchaseVIP(string source);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        private static extern void wa_purchaseVIP2(string payConfig,string csource, string position,string component);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        private static extern void wa_redirect(IntPtr t,string url);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_quit();

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wat_freeLoginInfo(IntPtr t);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wat_getPrivilege(IntPtr t, WPS_PRIVILEGE_FUNC callback);

        /// <summary>
        /// Each pointer obtained through this call is handed back to wat_freeLoginInfo by its
        /// caller once the fields it needs have been copied out.
        /// </summary>
        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_getLoginInfo(ref IntPtr WPS_LOGININFO_t);

        /// <summary>
        /// The returned handle is turned into a managed Bitmap with Image.FromHbitmap; a zero
        /// handle means no picture.
        /// </summary>
        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern IntPtr wat_getPortraitAsBitmap(IntPtr WPS_LOGININFO_t, int width, int height);

        /// <summary>
        /// This call and the two below return ints that the code compares with 1; any other value
        /// counts as false.
        /// </summary>
        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern int wat_isPersonalAccount(IntPtr  WPS_LOGININFO_t);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern int wat_isEnterpriseAccount(IntPtr  WPS_LOGININFO_t);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern int wat_isVIPAccount(IntPtr WPS_LOGININFO_t);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_syncLoginState();

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr wa_dcrm_load();

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        [return: MarshalAs(UnmanagedType.I4)]
        public static extern int wa_dcrm_init([MarshalAs(UnmanagedType.LPWStr)] string szCipherTokenVersion, [MarshalAs(UnmanagedType.LPWStr)] string szCipherToken, IntPtr WPS_LOGININFO_t, IntPtr customHeadHandle);
        
        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_onPrivilegeInfoChanged(WPS_USERCHANGED_FUNC callback);

        /// <summary>
        /// The ids are marshalled as ANSI char pointers, and no count is passed, so
        /// GetPrivilegeInfo appends a null element to end the array.
        /// </summary>
        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
        static extern int wa_getPrivilegeInfosAsync([MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.LPStr)] string[] privilegeIds, WPS_GETPRIVILEGE_FUNC callback);

        /// <summary>
        /// A return of 1 is the only result GetMechandiseInfos accepts; on it, count and infos
        /// describe a contiguous array of WPS_MERCHANDISEINFO that is then passed to
        /// wa_freeMechandiseInfo.
        /// </summary>
        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern int wa_getMechandiseInfo([In, Out] ref int countOfMechandiseInfo, [In, Out] ref IntPtr infos);

        [DllImport(KaccountSDKDll, CallingConvention = CallingConvention.Cdecl)]
        static extern void wa_freeMechandiseInfo(IntPtr infos);

        public delegate void EventUserStatusChanged(WPSUserInfo userInfo, SkuInfo skuInfo);
        /// <summary>
        /// Raised by onUserStatusChangedCallback, which runs from native callbacks as well as from
        /// Init and RefreshUserInfo, so handlers can be called more than once for one change.
        /// </summary>
        public static event EventUserStatusChanged OnUserStatusChanged;
        
        public delegate void EventPrivilegeChanged(List<string> privileges);
        
        /// <summary>
        /// Handlers get an empty list when the user is logged out, or the ids from the async
        /// privilege reply otherwise.
        /// </summary>
        public static event EventPrivilegeChanged OnPrivilegeChanged;
        
        /// <summary>
        /// Set once in Init and never cleared, so Init's body runs at most once per process, even
        /// after Dispose.
        /// </summary>
        private static bool m_inited = false;
        
        /// <summary>
        /// Replaced by a new object on every refresh rather than updated, so a WPSUserInfo already
        /// given to handlers keeps its old values.
        /// </summary>
        private static WPSUserInfo m_userInfo = null;
        
        /// <summary>
        /// Stays null when no config path was given, the file is missing or it failed to parse.
        /// </summary>
        static SkuConfig skuConfig = null;
        
        static SkuInfo userSkuInfo = null;
        /// <summary>
        /// Replaced, not cleared, on each privilege reply, so a list already passed to handlers is
        /// not changed later.
        /// </summary>
        static List<string> userPrivileges = new List<string>();
        /// <summary>
        /// Holds the caller's list from Init by reference, so later changes to that list affect
        /// every following privilege request.
        /// </summary>
        static List<string> initPrivileges = new List<string>();
        
        const string KaccountSDKDll = "wpsremixsdk.dll";

        #region REPORT DATA TO ZENVITOR
        private static string app_id;
        private static string app_name;
        /// <summary>
        /// Stays false until InitReportZenvitor runs, and Track sends nothing while it is false.
        /// </summary>
        private static bool isReportToZenvitor = false;
        private static void onUserPrivilegeChangedCallback(IntPtr t)
        {
        }
        // REPORT DATA TO ZENVITOR

        #endregion

        #region WPS FUNC
        private struct WPS_MERCHANDISEINFO
        {
            /// <summary>
            /// The three string pointers, in this order, make up one element of the native
            /// merchandise array; C# structs default to sequential layout, so Marshal.SizeOf gives
            /// the stride used when walking it.
            /// </summary>
            [MarshalAs(UnmanagedType.LPWStr)]
            public string sku;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string name;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string type;
        };

        private struct WPS_PRIVILEGEINFO
        {
            [MarshalAs(UnmanagedType.LPWStr)]
            public string id;
            /// <summary>
            /// value and consumed are never read, but they must stay so that Marshal.SizeOf matches
            /// the native element size that onPrivilegeInfosCallback steps by.
            /// </summary>
            Int64 value;
            Int64 consumed;
        };

        public enum WPS_UserType
        {
            None = -1,
            UT_User = 0,
            UT_Docer = 1,
            UT_Vip = 2,
            UT_SVIP = 3,
            UT_VipDocer = 4,
            UT_SVipDocer = 5,
            UT_VipSVip = 6,
            UT_VipSVipDocer = 7,
            // Names of another SDK version that 012 tests against: a logged-out user keeps None,
            // UserSVip is the SVIP type, and TBG01-TBG04 match no type this version reports.
            UnLogined = None,
            UserSVip = UT_SVIP,
            TBG01 = 8,
            TBG02 = 9,
            TBG03 = 10,
            TBG04 = 11
        }
     
        /// <summary>
        /// None is 1, not 0, and it is the default in WPSUserInfo, kept when neither account check
        /// returns 1.
        /// </summary>
        public enum WPS_AccountType
        {
            None = 1,
            Personal=2,
            Enterprise=3
        }
        
        /// <summary>
        /// A class rather than a struct, so Marshal.PtrToStructure can fill an existing instance;
        /// field order and types must match the native record, and the initial values are
        /// overwritten.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        class WPS_LOGININFO_t
        {
            public int login = 0;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string userName=string.Empty;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string userId=string.Empty;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string loginMode=string.Empty;
            /// <summary>
            /// Read from native memory as a 4-byte int; a number with no enum name keeps its value
            /// and prints as that number.
            /// </summary>
            public WPS_UserType userType= WPS_UserType.None;
            public IntPtr WPS_TOKEN;
            public IntPtr WPS_MEMBERINFO;
            public IntPtr WPS_PORTRAIT;
        }

        [StructLayout(LayoutKind.Sequential)]
        class WPS_USER_PRIVILEGE_t
        {
            Int64 timesRemaining;
            Int64 expireTime;
            Int64 now;
        }

        /// <summary>
        /// Matches the cdecl, parameterless form the native register functions expect for their
        /// notifications.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        private delegate void WPS_USERCHANGED_FUNC();

        /// <summary>
        /// These fields keep the delegates reachable for the process lifetime; a delegate passed to
        /// native code only as a temporary could be garbage-collected while native code still holds
        /// its function pointer.
        /// </summary>
        static WPS_USERCHANGED_FUNC waonLoginCallback;
        static WPS_USERCHANGED_FUNC waonUserVipStatusChangedCallback;
        static WPS_USERCHANGED_FUNC waonLogoutCallback;
        static WPS_USERCHANGED_FUNC waonThumbnailChangedCallback;
        static WPS_USERCHANGED_FUNC waonUserinfoChangedCallback;
        static WPS_USERCHANGED_FUNC waonPrivilegeInfoChangedCallback;

        [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        private delegate void WPS_PRIVILEGE_FUNC(IntPtr t);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        private delegate void WPS_GETPRIVILEGE_FUNC(IntPtr p,int n);
        static WPS_GETPRIVILEGE_FUNC wagetPrivilegeInfosAsyncCallback;

        private static ILog log = LogManager.GetLogger(typeof(WPS));

        public delegate void WriteLog(string info);

        public static event WriteLog WPSLog;

        /// <summary>
        /// All six user notifications map to the same handler, so any login, logout, VIP,
        /// thumbnail, user-info or privilege notice rebuilds the whole user state and raises both
        /// events.
        /// </summary>
        static  WPS()
        {
            waonLoginCallback = new WPS_USERCHANGED_FUNC(onUserStatusChangedCallback);
            waonUserVipStatusChangedCallback = new WPS_USERCHANGED_FUNC(onUserStatusChangedCallback);
            waonLogoutCallback = new WPS_USERCHANGED_FUNC(onUserStatusChangedCallback);
            waonThumbnailChangedCallback = new WPS_USERCHANGED_FUNC(onUserStatusChangedCallback);
            waonUserinfoChangedCallback = new WPS_USERCHANGED_FUNC(onUserStatusChangedCallback);
            waonPrivilegeInfoChangedCallback = new WPS_USERCHANGED_FUNC(onUserStatusChangedCallback);

            wagetPrivilegeInfosAsyncCallback = new WPS_GETPRIVILEGE_FUNC(onPrivilegeInfosCallback);
        }
        /// <summary>
        /// A managed snapshot of the login record built by onUserStatusChangedCallback; when logged
        /// out every field keeps its default.
        /// </summary>
        public class WPSUserInfo
        {
                               
            public string userName ="";
           
            public string userId = "";
            
            public string loginMode = "";
           
            public WPS_UserType userType = WPS_UserType.None;

            public WPS_AccountType accountType=WPS_AccountType.None;

            public bool login = false;

            /// <summary>
            /// Filled with a 64x64 image only for a logged-in user whose portrait call returns a
            /// handle.
            /// </summary>
            public Bitmap avatar = null;
            
            public bool IsVip = false;

            /// <summary>
            /// login, IsVip and avatar are left out of this text.
            /// </summary>
            public override string ToString()
            {
                var info = new System.Text.StringBuilder();
                info.AppendLine("User Name: " + userName);
                info.AppendLine("User ID: " + userId);
                info.AppendLine("Login Mode: " + loginMode);
                info.AppendLine("User Type: " + userType.ToString());
                info.AppendLine("Account Type: " + accountType.ToString());
                return info.ToString();
            }
        }

        #endregion

        /// <summary>
        /// Stored by Init and passed to WpsReport.Init on each refresh.
        /// </summary>
        private static string cipherToken="";
        /// <summary>
        /// 初始化WPS，需要在启动WPS之前调用
        /// </summary>
        /// <param name="wpsAppName">wps app名称</param>
        /// <param name="wpsDataToken">wps token</param>
        /// <param name="privileges">wps privileges</param>
        /// <param name="wpsConfigPath">wps config配置文件文件绝对路径</param>
        public static void Init(string wpsAppName, string wpsDataToken, List<string> privileges,string wpsConfigPath = "")
        {
            if (!m_inited)
            {
                log.Info("wps Init");
                WriteLogInfo("wps Init");
                m_inited = true;
                // The token, privilege list and config path must be stored before the callbacks
                // are registered, because the refresh run below reads all three.
                cipherToken = wpsDataToken;
                initPrivileges = privileges;
                WpsConfig.WpsConfigPath = wpsConfigPath;
                
                skuConfig = WpsConfig.GetWpsConfig();

                // The native library is initialised before any callback is registered.
                wa_init(wpsAppName);
                wa_onLogin(waonLoginCallback);
                wa_onUserVipStatusChanged(waonUserVipStatusChangedCallback);
                wa_onLogout(waonLogoutCallback);
                wa_onUserinfoChanged(waonUserinfoChangedCallback);
                wa_onThumbnailChanged(waonThumbnailChangedCallback);
                wa_onPrivilegeInfoChanged(waonPrivilegeInfoChangedCallback);
                

                // Runs the handler once directly, so subscribers get the current state without
                // waiting for a native notice.
                onUserStatusChangedCallback();
                wa_syncLoginState();

                // Sent only if InitReportZenvitor was called before Init.
                Track("sdk-init");

            }
        }


        /// <summary>
        /// init Report的参数
        /// </summary>
        /// <param name="zenvitorAppID">AppID</param>
        /// <param name="zenvitorAppName">AppName</param>
        /// <param name="isDataToZenvitor">是否向Zenvitor提交数据，默认值为true</param>
        public static void InitReportZenvitor(string zenvitorAppID, string zenvitorAppName, bool isDataToZenvitor = true)
        {
            // app_id must parse as a short for Track to send anything.
            app_id = zenvitorAppID;
            app_name = zenvitorAppName;
            isReportToZenvitor = isDataToZenvitor;
        }

        /// <summary>
        /// Does nothing when no WPSLog handler is attached.
        /// </summary>
        public static void WriteLogInfo(string info)
        {
            WPSLog?.Invoke(info);
        }

        /// <summary>
        /// 关闭WPS，需要在退出应用程序时调用
        /// </summary>
        public static void Dispose()
        {
            // wa_quit is called only after Init, while WpsReport.Uninit runs either way; m_inited
            // stays true afterwards.
            if (m_inited)
            {

                wa_quit();

            }
            WpsReport.Uninit();
        }
        /// <summary>
        /// 调起WPS的登录对话框，进行登录
        /// </summary>
        public static void Login(string csource = "", string position = "", string component = "")
        {
            // Tracked before the state check, so the event is recorded even when no dialog opens.
            Track("sdk-login");
            // The dialog opens only when a native login record exists and shows the user as logged
            // out; for a logged-in user nothing happens.
            OperateLogininfo(null, () =>
            {
                wa_setCommonParams(component, csource);
                wa_loginEx(position);
            });
        }
        /// <summary>
        /// 退出登录
        /// </summary>
        public static void Logout()
        {
            Track("sdk-logout");
            // Logout is issued only when the record shows a logged-in user.
            OperateLogininfo((info) => { wa_logout(); });
        }
        /// <summary>
        /// 购买会员（需要先登录）
        /// </summary>
        public static void Purchase(string payConfig = "",string csource = "", string position = "", string component = "")
        {
            Track("sdk-purchase");
            // With no logged-in user nothing happens and no error is reported.
            OperateLogininfo((info) =>{ wa_purchaseVIP2(payConfig, csource, position, component); });
        }

        /// <summary>
        /// 打开Web中心打开账号中心（需要先登录，否则打开的时候是空白页面）
        /// </summary>
        public static void OpenWebAccount()
        {
            OperateLogininfo((info) =>
            {
                // The login pointer is valid only inside this action, because OperateLogininfo
                // frees it right after the action returns.
                wa_redirect(info, "https://vip.wps.cn");
            });
        }

        /// <summary>
        /// 打开Web中心打开个人中心（需要先登录，否则打开的时候是空白页面）
        /// </summary>
        public static void OpenWebPersonalCenter()
        {
            OperateLogininfo((info) =>
            {
                wa_redirect(info, "https://vip.wps.cn/center_page/user_index");
            });
        }

        /// <summary>
        /// 显示产品介绍与市场活动/双电影海报分享页
        /// </summary>
        /// <param name="url">根据情况显示活动页面或者产品介绍页面</param>
        public static void OpenWebAccount2(string url = "https://vip.wps.cn")
        {
            Uri uri;
            if (Uri.TryCreate(url, UriKind.Absolute, out uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps))
            {
                System.Diagnostics.Process.Start(uri.AbsoluteUri);
            }
        }

        public static bool AddAppShortcut(string shortCutPath, string appId, string appName, string description, string extraParam, string iconPath)
        {
            // appId is lower-cased with the current culture before the call; a null appId throws a
            // NullReferenceException.
            return wa_addAppShortcut(shortCutPath, appId.ToLower(), appName, description, extraParam,iconPath);
        }

        public static void RunWpsApp(string appId, string runSource, string runParam)
        {
            wa_runWpsApp(appId, runSource, runParam);
        }

        public static void OpenFeedBack(string productId, string productName, string appName)
        {
            wa_open_feedback(productId, productName, appName);
        }

        #region REPORTDATA
        /// <summary>
        /// track user info to server
        /// </summary>
        public static void Track(string action, Dictionary<object, object> dict = null)
        {
            // Tracking is off until InitReportZenvitor enables it, so events raised during Init are
            // dropped unless that method was called first.
            if (!isReportToZenvitor)
                return;
            try
            {
                if (dict == null)
                {
                    // A dictionary passed by the caller is changed in place; if it already holds
                    // an "action" key, Add throws and the catch below drops the event.
                    dict = new Dictionary<object, object>();
                }
                dict.Add("action", action);
                // short.Parse limits app_id to -32768..32767; "40000" or a null app_id throws, and
                // the exception is swallowed.
                Zenvitor.CommUtilities.Report.TrackEvent("wps-affiliate", dict, short.Parse(app_id), app_name, "cn-shenzhen.log.aliyuncs.com", "wx-user-behavior2");
            }
            catch
            {
                //ignore
            }
        }
        #endregion

        public static void RefreshUserInfo()
        {
            // Runs the full refresh, so OnUserStatusChanged fires and a privilege request or empty
            // OnPrivilegeChanged follows.
            onUserStatusChangedCallback();
        }

        /// <summary>
        /// Reads the native login record and runs loginAction with its pointer when login is 1, or
        /// NotLoginAction otherwise; when no record is returned neither runs. The pointer is freed
        /// after either action, so actions must not keep it.
        /// </summary>
        private static void OperateLogininfo(Action<IntPtr> loginAction=null,Action NotLoginAction=null)
        {
            IntPtr t = System.IntPtr.Zero;
            wa_getLoginInfo(ref t);
            if (t != System.IntPtr.Zero)
            {
                var loginInfo = new WPS_LOGININFO_t();
                Marshal.PtrToStructure(t, loginInfo);

                if (loginInfo != null)
                {
                    if (loginInfo.login == 1)
                    {
                        loginAction?.Invoke(t);
                    }
                    else
                    {
                        NotLoginAction?.Invoke();
                    }
                }
            }
            wat_freeLoginInfo(t);
        }
        static void onUserStatusChangedCallback()
        {
            log.Info("wps *** start onUserStatusChangedCallback");
            WriteLogInfo("wps *** start onUserStatusChangedCallback");
            // Starts from defaults, so a logged-out or missing record leaves login false, empty
            // strings and None types.
            m_userInfo = new WPSUserInfo();
            var t = System.IntPtr.Zero;
            wa_getLoginInfo(ref t);
            if (t != System.IntPtr.Zero)
            {
                var loginInfo = new WPS_LOGININFO_t();
                Marshal.PtrToStructure(t, loginInfo);

                if (loginInfo != null)
                {
                    if (loginInfo.login == 1)
                    {
                        m_userInfo.login = true;
                        m_userInfo.userName = loginInfo.userName;
                        m_userInfo.userId = loginInfo.userId;
                        m_userInfo.loginMode = loginInfo.loginMode;
                        m_userInfo.userType = loginInfo.userType;
                        
                        // IsVip comes from its own native call and is not derived from userType.
                        m_userInfo.IsVip = wat_isVIPAccount(t) == 1;

                        if (wat_isPersonalAccount(t) == 1)
                        {
                            m_userInfo.accountType = WPS_AccountType.Personal;
                        }
                        // Checked after the personal test, so if both return 1 the account is
                        // reported as Enterprise.
                        if (wat_isEnterpriseAccount(t) == 1)
                        {
                            m_userInfo.accountType = WPS_AccountType.Enterprise;
                        }

                        IntPtr intPtr = wat_getPortraitAsBitmap(t, 64, 64);
                        if (intPtr != IntPtr.Zero)
                        {
                            // FromHbitmap builds a managed Bitmap from the handle.
                            m_userInfo.avatar = Image.FromHbitmap(intPtr);
                        }
                        

                        // The user fields are sent with the "sdk-logged-in" event; enum names are
                        // lower-cased, so Personal is sent as "personal".
                        Dictionary<object, object> dict = new Dictionary<object, object>();
                        dict.Add("user_id", m_userInfo.userId);
                        dict.Add("user_name", m_userInfo.userName);
                        dict.Add("login_mode", m_userInfo.loginMode);
                        dict.Add("user_type", m_userInfo.userType.ToString().ToLower());
                        dict.Add("account_type", m_userInfo.accountType.ToString().ToLower());
                        Track("sdk-logged-in", dict);
                    }
                    // Runs whenever a record exists, logged in or not; a logged-out user passes an
                    // empty userId.
                    WpsReport.Init(t, m_userInfo.userId, cipherToken);
                }
            }

            WriteLogInfo($"wps *** end m_userInfo:isnull:{m_userInfo==null},isLogin:{m_userInfo?.login ?? false};OnUserStatusChanged isnull:{OnUserStatusChanged == null}" );
            log.Info($"wps *** end m_userInfo:isnull:{m_userInfo == null},isLogin:{m_userInfo?.login ?? false};OnUserStatusChanged isnull:{OnUserStatusChanged == null}" );
            // The SKU is chosen on every refresh, including logged-out and missing-record cases,
            // before handlers are called.
            userSkuInfo = getMechandiseInfo();
            OnUserStatusChanged?.Invoke(m_userInfo, userSkuInfo);


            // Freed only after the handlers return, so the native record outlives the event.
            wat_freeLoginInfo(t);
            // Uses the list saved by Init; a null list makes AddRange in GetPrivilegeInfo throw
            // ArgumentNullException for a logged-in user.
            GetPrivilegeInfo(initPrivileges, m_userInfo);
        }

        private static void onPrivilegeInfosCallback(IntPtr myIntPtr, int count)
        {
            userPrivileges = new List<string>();
            int size = Marshal.SizeOf(typeof(WPS_PRIVILEGEINFO));
            // Elements are read at stride size: for count 3 the reads start at offsets 0, size and
            // 2*size from myIntPtr; count 0 raises the event with an empty list.
            for (int i = 0; i < count; i++)
            {
                WPS_PRIVILEGEINFO itemInfo =
                    (WPS_PRIVILEGEINFO)Marshal.PtrToStructure(IntPtr.Add(myIntPtr, i * size),
                        typeof(WPS_PRIVILEGEINFO));

                userPrivileges.Add(itemInfo.id);
            }
            OnPrivilegeChanged?.Invoke(userPrivileges);
            log.Info("wps ***  userPrivileges：" + string.Join(",", userPrivileges));
            WriteLogInfo("wps *** userPrivileges：" + string.Join(",", userPrivileges));
        }

        /// <summary>
        /// Logged-in users get an async request whose reply reaches onPrivilegeInfosCallback;
        /// logged-out users get an immediate empty OnPrivilegeChanged.
        /// </summary>
        public static void GetPrivilegeInfo(List<string> privileges,WPSUserInfo userInfo)
        {
            if (userInfo.login)
            {
                List<string> pris = new List<string>();
                pris.AddRange(privileges);
                // The trailing null ends the array: privileges ["a","b"] are sent as
                // ["a","b",null], three elements.
                pris.Add(null);
                wa_getPrivilegeInfosAsync(pris.ToArray(), wagetPrivilegeInfosAsyncCallback);
            }
            else
            {
                OnPrivilegeChanged?.Invoke(new List<string>());
            }
        }

        /// <summary>
        /// Returns the first SkuList entry, in config order, whose Sku equals any merchandise sku,
        /// else the config's Default, else WpsConfig.Default; the result is never null.
        /// </summary>
        private static SkuInfo getMechandiseInfo()
        {
            List<WPS_MERCHANDISEINFO> sku = GetMechandiseInfos();
            SkuInfo skuInfo = null;
            if (skuConfig != null)
            {
                foreach (var item in skuConfig.SkuList)
                {
                    if (skuInfo == null)
                    {
                        // With merchandise skus {"b","c"} and SkuList [a, c, b], entry c is chosen
                        // because it comes first in the config.
                        if (sku.Any(o => o.sku == item.Sku))
                        {
                            skuInfo = item;
                            break;
                        }
                        
                    }
                    else
                    {
                        break;
                    }
                    
                }

                if (skuInfo == null&&skuConfig.Default!=null)
                {
                    skuInfo = skuConfig.Default;
                }
            }
            if (skuInfo == null)
            {
                skuInfo = WpsConfig.Default;
            }
            log.Info($"wps ***  MerchandiseInfos.count:{sku.Count},skuInfo is null:{skuInfo == null}");
            WriteLogInfo($"wps *** MerchandiseInfos.count:{sku.Count},skuInfo is null:{skuInfo == null}");
            return skuInfo;
        }
        static List<WPS_MERCHANDISEINFO> GetMechandiseInfos()
        {
            int count = 0;
            var infos = System.IntPtr.Zero;

            List<WPS_MERCHANDISEINFO> result =new List<WPS_MERCHANDISEINFO>();
            // Results are read and freed only when the call returns 1; any other value gives an
            // empty list.
            if (wa_getMechandiseInfo(ref count,ref infos)==1)
            {
                if (count > 0 && infos != System.IntPtr.Zero)
                {
                    int size = Marshal.SizeOf(typeof(WPS_MERCHANDISEINFO));
                    for (int i = 0; i < count; i++)
                    {
                        // PtrToStructure copies the wide strings into managed strings, so the
                        // items stay valid after wa_freeMechandiseInfo.
                        WPS_MERCHANDISEINFO itemInfo =
                            (WPS_MERCHANDISEINFO)Marshal.PtrToStructure(IntPtr.Add(infos, i * size),
                                typeof(WPS_MERCHANDISEINFO));

                        result.Add(itemInfo);
                    }
                }

                if (infos != System.IntPtr.Zero)
                {
                    wa_freeMechandiseInfo(infos);
                }
            }
            return result;
        }
    }
}
