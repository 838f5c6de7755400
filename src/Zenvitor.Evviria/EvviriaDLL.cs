/*
 * Wraps a native user-system library so a desktop app can log users in and out, query their
 * authorization and show the library's account dialogs. Init configures the library once,
 * registers two native callbacks held in static fields, then starts auto-login. The library
 * reports login results to CallBackFunction, which copies the account struct and hands it to
 * UserStatusChanged. UserStatusChanged runs one call at a time behind a semaphore: it builds an
 * EvviriaUserInfo, asks for authorization on a permission id chosen by account type, downloads the
 * avatar and raises OnUserStatusChanged. RefreshStatus repeats the authorization query
 * synchronously on an existing info object, and the structs and enums below mirror native layouts
 * and result codes for marshalling.
 */
using log4net;
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;
using System.Drawing;

namespace Zenvitor.Evviria
{
    /// <summary>
    /// All state here is static, so the process keeps a single view of the login session that every
    /// caller shares.
    /// </summary>
    public static class EvviriaDLL
    {
        private static ILog log = LogManager.GetLogger(typeof(EvviriaDLL));
        /// <summary>
        /// Set before the native Init call runs, so any later Init call does nothing, even if the
        /// first one failed or threw; nothing in this class sets it back to false.
        /// </summary>
        static bool m_inited = false;

        /// <summary>
        /// 用户状态发生改变时触发
        /// </summary>
        public static event EventUserStatusChanged OnUserStatusChanged;
        /// <summary>
        /// On a login callback it is raised with false before the user info is built and with true
        /// after the semaphore is released, including when processing throws; logout callbacks do
        /// not raise it.
        /// </summary>
        public static event EventOnLoginActionChanged OnLoginActionChanged;
        public delegate void EventUserStatusChanged(EvviriaUserInfo userInfo);
        public delegate void EventOnLoginActionChanged(bool loginAction);
        /// <summary>
        /// These values start at 1, unlike EvviriaAccountType, which starts at 0. The two enums
        /// cannot be cast into each other.
        /// </summary>
        public enum Evviria_AccountType
        {
            None = 1,
            Personal = 2,
            Enterprise = 3
        }
        private static string app_id = null;
        private static string app_path = null;
        /// <summary>
        /// Keeps the delegate handed to native code reachable, so the garbage collector cannot
        /// collect it while the library still holds the function pointer; a delegate stored only in
        /// a local would not stay alive.
        /// </summary>
        private static UserSystem.OnLoginCallback loginCallbackProc;
        /// <summary>
        /// Kept alive for the same reason as loginCallbackProc, for the authorization callback.
        /// </summary>
        private static UserSystem.OnAuthorizeCallback authCallbackProc;
        /// <summary>
        /// One-slot async lock: only one UserStatusChanged body runs at a time, so a second login
        /// callback that arrives during an avatar download waits instead of interleaving its
        /// events.
        /// </summary>
        private static readonly System.Threading.SemaphoreSlim semaphore =
            new System.Threading.SemaphoreSlim(1, 1);

        //登录退出回调
        private static void CallBackFunction(System.IntPtr pAccountInfo, EvviriaLoginState nLoginState, string strMsg, System.IntPtr pVoid)
        {
            //登录回调
            if (nLoginState == EvviriaLoginState.EVVIRIA_LOGIN_STATE_LOGIN || nLoginState == EvviriaLoginState.EVVIRIA_LOGIN_STATE_SWITCH_LOGIN)
            {
                // The pointer is read only for login and switch-login, because the library passes
                // no account on logout. PtrToStructure copies the native struct into a managed
                // value, so its arrays stay usable after the callback returns.
                EvviriaAccountInfo user = (EvviriaAccountInfo)System.Runtime.InteropServices.Marshal.PtrToStructure(pAccountInfo, typeof(EvviriaAccountInfo));

                log.Info("登录成功回调=================================");
                // The account's accountId, not its id or userId field, is what serves as the user
                // id everywhere in this class.
                string strUserId = user.accountId.ToString();
                // Decodes all 256 bytes, so any trailing zero bytes appear in the log as NUL
                // characters; UserStatusChanged cuts the name at the first zero byte instead.
                string strUserName = System.Text.Encoding.UTF8.GetString(user.nickname);
                string strHeadIcon = System.Text.Encoding.UTF8.GetString(user.avatar).Trim();

                log.Info("用户信息：");
                log.Info("id：" + strUserId);
                log.Info("name：" + strUserName);
                log.Info("headIcon：" + strHeadIcon);
                log.Info("qyname：" + System.Text.Encoding.UTF8.GetString(user.companyName));
                // The accountType logged here is the library's 0/1 value, not the 1–3 values of
                // Evviria_AccountType.
                log.Info("accountType：" + user.accountType.ToString());//0-个人用户 1-企业用户
                log.Info("authType：" + user.authType.ToString());//账号类型
                log.Info("isLogin：" + user.isLogin.ToString());//是否已经登录
                log.Info("isCurrent：" + user.isCurrent.ToString());//是否为当前账号
                // The struct is passed by value, so the async handler works on its own copy once
                // this callback has returned.
                UserStatusChanged("LoginCallBack", user);
            }
            else
            {
                log.Info("退出登录成功回调=================================");
                log.Info("退出登录，原因是：" + ToUnicode(strMsg));
                // A default struct holds zeroes and null arrays. The logout path never reads it
                // and only raises OnUserStatusChanged with a fresh EvviriaUserInfo whose login is
                // false.
                UserStatusChanged("LogOutCallBack", new EvviriaAccountInfo());
            }
        }

        //权限变更回调
        private static void AuthCallBackFunction(EvviriaCode nAuthorized, System.IntPtr pVoid)
        {
            log.Info("权限变更回调=================================");
            // Only the two change codes are recognised, and both are only logged; any other code
            // logs just the header line.
            if (nAuthorized == EvviriaCode.EVVIRIA_AUTH_CHANGE)
            {
                log.Info("权限有变化");
            }
            else if (nAuthorized == EvviriaCode.EVVIRIA_AUTH_NO_CHANGE)
            {
                log.Info("权限没有变化");
            }
        }

        /// <summary>
        /// Encodes the text with Encoding.Default (the ANSI code page on .NET Framework), converts
        /// those bytes from UTF-8 to the default encoding, then decodes them. ASCII-only text comes
        /// back unchanged. It is used only on the logout reason message.
        /// </summary>
        private static string ToUnicode(string utf8)
        {
            Byte[] bts = Encoding.Default.GetBytes(utf8);
            Byte[] utf8_bts = Encoding.Convert(Encoding.UTF8, Encoding.Default, bts, 0, bts.Length);

            return Encoding.Default.GetString(utf8_bts, 0, utf8_bts.Length);
        }

        /// <summary>
        /// Works in the opposite direction to ToUnicode. It converts the default-encoded bytes to
        /// UTF-8, then decodes those UTF-8 bytes with the default encoding, so each UTF-8 byte
        /// becomes a character of the result. ASCII text is unchanged. Init uses it for
        /// productName.
        /// </summary>
        private static string ToUTF8(string str)
        {
            Byte[] bts = Encoding.Default.GetBytes(str);
            Byte[] utf8_bts = Encoding.Convert(Encoding.Default, Encoding.UTF8, bts, 0, bts.Length);

            return Encoding.Default.GetString(utf8_bts);
        }

        /// <summary>
        /// 用户状态发生改变时触发
        /// </summary>
        private static async void UserStatusChanged(string type, EvviriaAccountInfo info)
        {
            // If the slot is free this completes at once and the body runs on the callback thread
            // until the Task.Run await; a second caller is parked here until Release.
            await semaphore.WaitAsync();

            try
            {
                // Starts with login false, empty strings and the personal type; on logout it is
                // raised in exactly this state.
                EvviriaUserInfo userinfo = new EvviriaUserInfo();
                if (type == "LoginCallBack")
                {
                    // Raised before any work, so listeners can mark a login as in progress.
                    OnLoginActionChanged?.Invoke(false);
                    userinfo.userId = info.accountId.ToString();
                    // 找到有效数据的实际长度
                    int validLength = info.nickname.Length;
                    for (int i = 0; i < info.nickname.Length; i++)
                    {
                        if (info.nickname[i] == 0) // 找到空字符
                        {
                            validLength = i;
                            break;
                        }
                    }
                    userinfo.userName = Encoding.UTF8.GetString(info.nickname, 0, validLength);
                    // Copies the library's 0/1 account type, which also selects the permission id
                    // below and in RefreshStatus.
                    userinfo.accountType = info.accountType;
                    // Login state comes from a fresh IsLogin call, not from the struct's isLogin
                    // field.
                    userinfo.login = UserSystem.IsLogin();

                    try
                    {
                        if (userinfo.login)
                        {
                            // Moves the blocking native query onto a thread-pool thread; the rest
                            // of the method continues on whatever thread the await resumes on.
                            EvviriaCode code = await Task.Run(() =>
                            {
                                EvviriaAuthorizationInfo authInfo = new EvviriaAuthorizationInfo();
                                // Personal accounts are checked against permission id 10008 and
                                // every other type against 10; RefreshStatus uses the same pair.
                                if (info.accountType == EvviriaAccountType.EVVIRIA_ACCOUNT_TYPE_PERSONAL)
                                    return UserSystem.GetAuthorizationInfo(10008, ref authInfo, true);
                                else
                                    return UserSystem.GetAuthorizationInfo(10, ref authInfo, true);
                            });
                            // EVVIRIA_OK sets VIP. EVVIRIA_AUTH_NO_AUTH clears VIP. A device-limit
                            // code sets both VIP and limit. Any other code is only logged and
                            // leaves IsVip and limit at their defaults of false.
                            switch (code)
                            {
                                case EvviriaCode.EVVIRIA_OK:
                                    userinfo.IsVip = true;
                                    break;
                                case EvviriaCode.EVVIRIA_AUTH_NO_AUTH:
                                    userinfo.IsVip = false;
                                    break;
                                case EvviriaCode.EVVIRIA_AUTH_DEVICE_LIMIT:
                                    userinfo.IsVip = true;
                                    userinfo.limit = true;
                                    log.Info("UserStatusChanged：More than three");
                                    break;
                                default:
                                    log.Info("获取失败，错误码为：" + code);
                                    break;
                            }

                            // The avatar is fetched only when the user is logged in and the
                            // trimmed avatar bytes decode to a non-empty string, which is used
                            // directly as the request URL.
                            if (!String.IsNullOrEmpty(Encoding.UTF8.GetString(info.avatar).Trim()))
                            {
                                System.Net.WebRequest webreq =
                                    System.Net.WebRequest.Create(Encoding.UTF8.GetString(info.avatar).Trim());
                                // A synchronous request made while the semaphore is held, so
                                // queued status changes wait for the download.
                                System.Net.WebResponse webres = webreq.GetResponse();
                                System.IO.Stream stream = webres.GetResponseStream();
                                // The Bitmap is decoded from the response stream and copied, so
                                // the stream can be closed; avatar keeps the copy.
                                Bitmap bitmap;
                                using (Bitmap source = new Bitmap(stream))
                                {
                                    bitmap = new Bitmap(source);
                                }
                                stream.Close();
                                userinfo.avatar = bitmap;
                            }
                        }
                        else
                        {
                            userinfo.IsVip = false;
                            userinfo.avatar = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        log.ErrorFormat("headIcon, UserStatusChanged:{0}.", ex.ToString());
                    }
                }
                // ToString includes only name, id and login mode, so VIP and limit state do not
                // appear in this log line.
                log.Info(string.Format("userinfo: {0}", userinfo));
                // Handlers run while the semaphore is still held and on the thread that reached
                // this point, which after the Task.Run await need not be the UI thread.
                OnUserStatusChanged?.Invoke(userinfo);
            }
            finally
            {
                // The semaphore is released before the true notification, so a queued call can
                // start while listeners handle it.
                semaphore.Release();
                if (type == "LoginCallBack")
                {
                    OnLoginActionChanged?.Invoke(true);
                }
            }
        }

        /// <summary>
        /// Runs at most once per process. handle is used both as the init window and as the pVoid
        /// passed to both callback registrations.
        /// </summary>
        public static void Init(string appId, string path, IntPtr handle)
        {
            if (!m_inited)
            {
                try
                {
                    EvviriaInitInfo initInfo = new EvviriaInitInfo();
                    // Product values are fixed here; the empty version, uuid and agent strings are
                    // passed to the library as given.
                    initInfo.productId = "EvviriaREC";
                    initInfo.productName = ToUTF8("Foxit录屏大师");
                    initInfo.productVersion = "";
                    initInfo.licenseProductId = "EvviriaREC";
                    initInfo.licenseProductVersion = "";
                    initInfo.evviriaUuid = "";
                    initInfo.agent = "";

                    initInfo.hwnd = handle;
                    initInfo.showLicense = false;//不需要显示，传入false
                    initInfo.showBindDlg = false;
                    // Selects the WeChat login type for the library's login UI.
                    initInfo.loginType = EvviriaLoginType.EVVIRIA_LOGIN_TYPE_WECHAT;
                    log.Info("Init");

                    m_inited = true;//不管是否成功，只用于临时控制，避免在其他的逻辑中未失败导致二次失败。

                    // The result code is only logged; callback registration and auto-login
                    // continue whatever it is.
                    EvviriaCode code = UserSystem.Init(ref initInfo);
                    log.Info("初始化结果:" + code);

                    log.Info("设置回调=================================");
                    // Callbacks are registered before AutoLogin, so the outcome of auto-login
                    // reaches CallBackFunction; the library reports login results only through
                    // that callback.
                    loginCallbackProc = new UserSystem.OnLoginCallback(CallBackFunction);
                    authCallbackProc = new UserSystem.OnAuthorizeCallback(AuthCallBackFunction);
                    UserSystem.SetLoginStateCallBack(loginCallbackProc, handle);
                    UserSystem.SetAuthorizedStateCallBack(authCallbackProc, handle);

                    // appId and path are kept in static fields and are not passed to the library
                    // here.
                    app_id = appId;
                    app_path = path;

                    // The returned code is not checked; success or failure shows up later through
                    // the login callback.
                    UserSystem.AutoLogin();

                    log.Info("自动登录完成=================================");
                }
                catch (Exception ex)
                {
                    // Because m_inited was set earlier, a failed Init cannot be retried in this
                    // process.
                    log.ErrorFormat("EvviriaDLL, Init:{0}.", ex.ToString());
                }
            }
        }

        /// <summary>
        /// Shows the library's login dialog; a successful login reaches callers through
        /// CallBackFunction and OnUserStatusChanged, not through this method.
        /// </summary>
        public static void Login(IntPtr handle)
        {
            EvviriaCode code = UserSystem.ShowLoginDlg(handle);

        }

        /// <summary>
        /// The library then reports logout through the login callback, which raises
        /// OnUserStatusChanged with a logged-out user.
        /// </summary>
        public static void Logout(IntPtr handle)
        {
            UserSystem.Logout();
        }

        /// <summary>
        /// The URL is passed to the library's OpenUrl as given.
        /// </summary>
        public static void Purchase(IntPtr handle, string url)
        {
            UserSystem.OpenUrl(url);
        }

        /// <summary>
        /// Win32 MSG layout, handed to the library's message filter.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct MSG
        {
            public IntPtr hwnd;
            public uint message;
            public IntPtr wParam;
            public IntPtr lParam;
            public uint time;
            public POINT pt;
        }

        /// <summary>
        /// Win32 POINT layout, embedded in MSG as the cursor position.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct POINT
        {
            public int x;
            public int y;
        }

        /// <summary>
        /// Lets the library's dialogs see a window message (pMsg points to a MSG).
        /// </summary>
        public static void PreTranslateMessage(IntPtr pMsg)
        {
            UserSystem.PreTranslateMessage(pMsg);
        }

        /// <summary>
        /// Reads the current account, writes a permission id list into unmanaged memory, shows the
        /// user info dialog near pt relative to handle, then frees the list.
        /// </summary>
        public static void UserWindow(IntPtr handle, Point pt)
        {
            log.Info("显示用户信息弹窗=================================");
            EvviriaUserInfoDlgParam param = new EvviriaUserInfoDlgParam();
            param.hwnd = handle;
            param.x = pt.X;
            param.y = pt.Y;
            param.bShowPermission = true;

            IntPtr intPtr;
            int count = 0;

            EvviriaAccountInfo accgwInfo = new EvviriaAccountInfo();
            UserSystem.GetCurrentAccountInfo(ref accgwInfo);

            // Personal accounts show three permission ids and any other type shows one; the ids
            // differ from those used for the VIP check.
            if (accgwInfo.accountType == EvviriaAccountType.EVVIRIA_ACCOUNT_TYPE_PERSONAL)
            {
                int[] array = new int[] { 10401, 10062, 10024 };
                // Four bytes per int: three ids take 12 bytes, and Marshal.Copy writes
                // array.Length ints into that block.
                intPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(array.Length * 4);
                System.Runtime.InteropServices.Marshal.Copy(array, 0, intPtr, array.Length);
                count = array.Length;
            }
            else
            {
                int[] array = new int[] { 10 };
                intPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(array.Length * 4);
                System.Runtime.InteropServices.Marshal.Copy(array, 0, intPtr, array.Length);
                count = array.Length;
            }

            param.permissionIds = intPtr;
            param.nCount = count;
            // The dialog gets empty strings for all four URLs.
            param.usercenterUrl = "";
            param.buyUrl = "";
            param.privilegesUrl = "";
            param.buyUpdateUrl = "";

            EvviriaCode code = UserSystem.ShowUserInfoDlg(ref param);

            // Freed only after ShowUserInfoDlg returns, so the dialog reads the id list while it
            // is still allocated.
            System.Runtime.InteropServices.Marshal.FreeHGlobal(intPtr);
        }

        /// <summary>
        /// A synchronous counterpart of the authorization part of UserStatusChanged. It updates the
        /// passed object in place, raises OnUserStatusChanged with it and returns its IsVip.
        /// </summary>
        public static bool RefreshStatus(EvviriaUserInfo userinfo)
        {
            try
            {
                if (userinfo.login)
                {
                    // The starting value is overwritten by either branch below.
                    EvviriaCode code = EvviriaCode.EVVIRIA_UNINIT;
                    EvviriaAuthorizationInfo authInfo = new EvviriaAuthorizationInfo();
                    if (userinfo.accountType == EvviriaAccountType.EVVIRIA_ACCOUNT_TYPE_PERSONAL)
                        code = UserSystem.GetAuthorizationInfo(10008, ref authInfo, true);
                    else
                        code = UserSystem.GetAuthorizationInfo(10, ref authInfo, true);
                    // Fields that a case does not set keep their earlier values on the passed
                    // object. For example, limit stays true after a later EVVIRIA_OK, and an
                    // unrecognised code leaves IsVip as it was.
                    switch (code)
                    {
                        case EvviriaCode.EVVIRIA_OK:
                            userinfo.IsVip = true;
                            break;
                        case EvviriaCode.EVVIRIA_AUTH_NO_AUTH:
                            userinfo.IsVip = false;
                            break;
                        case EvviriaCode.EVVIRIA_AUTH_DEVICE_LIMIT:
                            userinfo.IsVip = true;
                            userinfo.limit = true;
                            log.Info("UserStatusChanged：More than three");
                            break;
                        default:
                            log.Info("获取失败，错误码为：" + code);
                            break;
                    }
                }
                else
                {
                    // When logged out, VIP is cleared and the avatar reference is dropped; limit
                    // is left as it was.
                    userinfo.IsVip = false;
                    userinfo.avatar = null;
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("headIcon, UserStatusChanged:{0}.", ex.ToString());
            }
            log.Info(string.Format("RefreshStatusUserinfo: {0}", userinfo));
            OnUserStatusChanged?.Invoke(userinfo);
            // Returns the value after handlers have run, so a handler that changes IsVip affects
            // the result.
            return userinfo.IsVip;
        }

        /// <summary>
        /// A mutable class passed to handlers by reference, so RefreshStatus changes are visible to
        /// anyone holding the object raised earlier.
        /// </summary>
        public class EvviriaUserInfo
        {
            /// <summary>
            /// Used by the log lines; only name, id and login mode are included.
            /// </summary>
            public override string ToString()
            {
                var builder = new StringBuilder();

                builder.AppendLine("User Name: " + userName);
                builder.AppendLine("User ID: " + userId);
                builder.AppendLine("Login Mode: " + loginMode);

                return builder.ToString();
            }
            public bool login = false;
            public string userName = "";
            public string userId = "";
            public string loginMode = "";
            public Bitmap avatar = null;
            /// <summary>
            /// Defaults to personal, the same as the library's zero value.
            /// </summary>
            public EvviriaAccountType accountType = EvviriaAccountType.EVVIRIA_ACCOUNT_TYPE_PERSONAL;
            public bool IsVip = false;
            /// <summary>
            /// Becomes true only when the authorization query returns the device-limit code.
            /// </summary>
            public bool limit = false;
        }

        /// <summary>
        /// Byte-packed layout with one-byte bools and inline 128-character string buffers, encoded
        /// with the struct's default ANSI charset.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct PermissionInfoEx
        {
            [MarshalAs(UnmanagedType.I1)]
            public bool authorized;

            [MarshalAs(UnmanagedType.I1)]
            public bool deviceLimit;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
            public string timestamp;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
            public string startTime;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
            public string expireTime;
        };
        /// <summary>
        /// Byte-packed layout. nickname, companyAddr and companyName are kept as raw bytes so they
        /// can be decoded as UTF-8, while the other text fields are fixed ANSI string buffers.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct UserInfoStruct
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public string userId;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)]
            public byte[] nickname; //昵称

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 1024)]
            public string headIcon;

            //sys_admin系统管理员，enterprise_admin企业管理员，enterprise_user企业员工
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
            public string roleName;

            //create tgc
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
            public string tgc;

            //用户名
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public string userName;

            [MarshalAs(UnmanagedType.I8)]
            private long companyId; //企业id

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1024)]
            public byte[] companyAddr;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public string companyDomain;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public string companyEmail;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)]
            public byte[] companyName;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public string companyNo;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
            public string companyPhone;

        };

    }

    /// <summary>
    /// P/Invoke declarations for the native library: all use Cdecl, and string parameters are
    /// marshalled as UTF-16.
    /// </summary>
    class UserSystem
    {
        /// <summary>
        /// Loaded by the normal DLL search on first call, so the DLL must be findable by the
        /// process.
        /// </summary>
        private const string library = "EvviriaUserSystemSDK.dll";

        /// <summary>
        /// 初始化，生成单实例对象
        /// </summary>
        /// <returns></returns>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern EvviriaCode Init(ref EvviriaInitInfo pEvviriaInitInfo);

        /// <summary>
        /// 释放单实例对象
        /// </summary>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern void Release();

        /// <summary>
        /// 自动登录
        /// 检测当前的登录状态，如果未登录则进行自动登录行为
        /// 登录成功后通过SetLoginStateCallBack获取登录状态和用户信息
        /// </summary>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern EvviriaCode AutoLogin();

        /// <summary>
        /// 获取用户令牌，在退出登录或未登录情况下会返回FOXIT_UNLOGIN
        /// </summary>
        /// <param name="pAccessToken">返回的TOKEN</param>
        /// <param name="nLen">TOKEN长度</param>
        /// <param name="bRefresh">是否让TOKEN过期重新获取一个新的，false将使用未过期的TOKEN</param>
        /// <returns></returns>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern EvviriaCode GetAccessToken(IntPtr pAccessToken, int nLen, bool bRefresh);

        /// <summary>
        /// 用来显示登录界面
        /// </summary>
        /// <param name="pHwnd">屏幕上UI界面的父窗口</param>
        /// <returns></returns>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern EvviriaCode ShowLoginDlg(IntPtr pHwnd);


        /// <summary>
        /// 显示用户信息弹窗
        /// </summary>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern EvviriaCode ShowUserInfoDlg(ref EvviriaUserInfoDlgParam param);

        /// <summary>
        /// 获取弹窗的HWND
        /// </summary>
        /// <returns></returns>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern IntPtr GetUserInfoHwnd();

        /// <summary>
        /// 关闭弹窗
        /// </summary>
        /// <returns></returns>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern EvviriaCode CloseUserInfoDlg();

        /// <summary>
        /// 显示代理设置界面
        /// </summary>
        /// <param name="pHwnd">屏幕上UI界面的父窗口</param>
        /// <returns></returns>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern EvviriaCode ShowProxyDlg(IntPtr pHwnd);

        /// <summary>
        /// 是否已登录
        /// </summary>
        /// <returns></returns>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern bool IsLogin();

        /// <summary>
        /// 登录状态回调
        /// </summary>
        /// <param name="pAccountInfo">账号信息 退出登录该参数为空</param>
        /// <param name="nLoginState">登录状态 EvviriaLoginState</param>
        /// <param name="strMsg">状态消息</param>
        /// <param name="pVoid">附加信息</param>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public delegate void OnLoginCallback(System.IntPtr pAccountInfo, EvviriaLoginState nLoginState, string strMsg, System.IntPtr pVoid);


        /// <summary>
        /// 获取当前账号的基本信息
        /// </summary>
        /// <returns></returns>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern EvviriaCode GetCurrentAccountInfo(ref EvviriaAccountInfo pAccountInfo);

        /// <summary>
        /// 获取用户权限信息
        /// 用户必须是登录的状态
        /// </summary>
        /// <param name="nPermissionId">权益ID 必传</param>
        /// <param name="pEvviriaAuthInfo">用户权限信息</param>
        /// <returns></returns>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern EvviriaCode GetAuthorizationInfo(int nPermissionId, ref EvviriaAuthorizationInfo pEvviriaAuthInfo, bool bFromWeb = true);

        /// <summary>
        /// 退出登录
        /// </summary>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern EvviriaCode Logout();

        /// <summary>
        /// 打开url
        /// </summary>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern void OpenUrl(string url);

        /// <summary>
        /// 消息预处理
        /// </summary>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern bool PreTranslateMessage(IntPtr pMsg);

        /// <summary>
        /// 注册登录相关回调
        /// </summary>
        /// <param name="pCallBack">回调</param>
        /// <param name="pVoid">挂靠窗口句柄</param>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern void SetLoginStateCallBack(OnLoginCallback pCallBack, System.IntPtr pVoid);

        /// <summary>
        /// 授权状态回调
        /// </summary>
        /// <param name="nAuthorized">授权状态 EVVIRIA_AUTH_CHANGE EVVIRIA_AUTH_NO_CHANGE</param>
        /// <param name="pVoid">附加信息</param>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public delegate void OnAuthorizeCallback(EvviriaCode nAuthorized, System.IntPtr pVoid);

        /// <summary>
        /// 注册授权状态变更回调
        /// </summary>
        /// <param name="pCallBack">回调</param>
        /// <param name="pVoid">挂靠窗口句柄</param>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern void SetAuthorizedStateCallBack(OnAuthorizeCallback pCallBack, System.IntPtr pVoid);

        /// <summary>
        /// 获取用户所有的权益信息
        /// 用户必须是登录的状态
        /// </summary>
        [DllImport(library, CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        public static extern EvviriaCode GetAuthorizationInfos(ref EvviriaAuthorizationInfo pEvviriaAuthInfos, ref int nCount, bool bFromWeb = true);
    }

    /// <summary>
    /// Must match the native account struct byte for byte, because PtrToStructure and
    /// GetCurrentAccountInfo fill it from native memory. Bools are one byte, the byte arrays hold
    /// raw UTF-8, and the string buffers use the default ANSI charset.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 8)]
    public struct EvviriaAccountInfo
    {
        //帐号ID
        [MarshalAs(UnmanagedType.I8)]
        public Int64 id; //账户ID

        //用户ID
        [MarshalAs(UnmanagedType.I8)]
        public Int64 userId;

        /// <summary>
        /// This is the field used as the user id string in the login path.
        /// </summary>
        [MarshalAs(UnmanagedType.I8)]
        public Int64 accountId;

        //账户类型
        [MarshalAs(UnmanagedType.I4)]
        public EvviriaAccountType accountType;

        //帐号类型
        [MarshalAs(UnmanagedType.I4)]
        public EvviriaAuthType authType;

        //登录状态
        [MarshalAs(UnmanagedType.I1)]
        public bool isLogin;

        /// <summary>
        /// Only logged; status decisions use IsLogin instead.
        /// </summary>
        [MarshalAs(UnmanagedType.I1)]
        public bool isCurrent; // 是否为当前登录

        //昵称
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)]
        public byte[] nickname;

        //头像
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 512)]
        public byte[] avatar;

        [MarshalAs(UnmanagedType.I8)]
        public Int64 companyId;

        [MarshalAs(UnmanagedType.I4)]
        public EvviriaCompanyRole companyRole;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)]
        public byte[] companyAddr;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string companyDomain;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string companyEmail;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)]
        public byte[] companyName;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
        public string companyNo;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
        public string companyPhone;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
        public string email;   //绑定的邮箱
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
        public string phone;  //绑定的手机
        [MarshalAs(UnmanagedType.I1)]
        public bool emailVerified; //邮箱是否验证
        [MarshalAs(UnmanagedType.I1)]
        public bool phoneVerified; // 手机是否验证
        [MarshalAs(UnmanagedType.I1)]
        public bool isActivate;
    };

    /// <summary>
    /// Filled by GetAuthorizationInfo. Its bool has no MarshalAs, so it is marshalled as a
    /// four-byte Win32 BOOL, unlike the one-byte bools in EvviriaAccountInfo.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 8)]
    public struct EvviriaAuthorizationInfo
    {
        //账户ID
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string accountId;

        //权限ID
        public int permissionId;

        //生效时间
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string effectTime;

        //到期时间
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string expireTime;

        //会员等级
        public int vipLevel;

        //权限消息
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 1024)]
        public string msg;

        //是否越出授权数
        public bool isOutNumber;

        //产品ID
        public int productId;
    };

    /// <summary>
    /// The library's 0-based account type, stored in EvviriaUserInfo.accountType; it cannot be cast
    /// to the 1-based Evviria_AccountType.
    /// </summary>
    public enum EvviriaAccountType
    {
        EVVIRIA_ACCOUNT_TYPE_PERSONAL = 0, //个人账户
        EVVIRIA_ACCOUNT_TYPE_COMPANY = 1, //企业账户
    };
    /// <summary>
    /// The login method reported in EvviriaAccountInfo.authType; this class only logs it.
    /// </summary>
    public enum EvviriaAuthType
    {
        EVVIRIA_AUTH_TYPE_WEIXIN = 0,     // 微信
        EVVIRIA_AUTH_TYPE_QQ = 1,         // QQ
        EVVIRIA_AUTH_TYPE_SINA = 2,       // 新浪 
        EVVIRIA_AUTH_TYPE_PASSWORD = 3,   // 账号
        EVVIRIA_AUTH_TYPE_SMS = 4,   //短信
        EVVIRIA_AUTH_TYPE_EVVIRIA_APP = 5,   // Foxit应用，用于三方
        EVVIRIA_AUTH_TYPE_EVVIRIA_EDIT = 6,   // Foxit编辑APP
    };
    /// <summary>
    /// Returned by most imports and passed to the authorization callback. Codes 400–505 carry HTTP
    /// status numbers. This class acts only on OK, AUTH_NO_AUTH, AUTH_DEVICE_LIMIT, AUTH_CHANGE and
    /// AUTH_NO_CHANGE, and uses UNINIT as a starting value.
    /// </summary>
    public enum EvviriaCode
    {
        EVVIRIA_OK = 0,
        EVVIRIA_ERROR = 1,
        EVVIRIA_UNINIT = 2, // 未初始化
        EVVIRIA_PRODUCTINFO_EMPTY = 3, // 产品信息为空
        EVVIRIA_VERIFY_ERROR = 4, // 校验出错
        EVVIRIA_UNLOGIN = 5, // 未登录
        EVVIRIA_NO_LISCENSE = 6, // 缺乏授权
        EVVIRIA_REQUEST_ERROR = 7, // 请求失败
        EVVIRIA_NET_ERROR = 8, // 网络连接失败
        EVVIRIA_REPONSE_EMPTY = 9, // 响应为空
        EVVIRIA_PARSE_ERROR = 10, // 解析失败
        EVVIRIA_PARAM_SIZE_ERROR = 11, // 参数大小错误
        EVVIRIA_DATA_EMPTY = 12, // 数据为空
        EVVIRIA_RESPONSE_DATA_ERROR = 13, // 响应数据错误
        EVVIRIA_TOKEN_EMPTY = 14, // 未获取到token
        EVVIRIA_TOKEN_EXPIRE_ERROR = 15, // token过期错误
        EVVIRIA_ENCRYPT_ERROR = 16, // 加密错误
        EVVIRIA_DNCRYPT_ERROR = 17, // 解密错误
        EVVIRIA_SIGN_ERROR = 18, // 签名错误
        EVVIRIA_AUTH_NO_AUTH = 19, // 未授权权限
        EVVIRIA_SN_LOCALTIME_CHANGED = 20, // 本地认证时间被篡改
        EVVIRIA_SN_AUTH_EXPIRE = 21, // 认证过期

        EVVIRIA_NO_SN = 22, //未加载sn 要在认证登录后才能加载软件认证码
        /// <summary>
        /// Treated as VIP with the limit flag set, in both UserStatusChanged and RefreshStatus.
        /// </summary>
        EVVIRIA_AUTH_DEVICE_LIMIT = 23, //机器设备超出限制
        EVVIRIA_AUTH_CHANGE = 24, //权限变化
        EVVIRIA_AUTH_NO_CHANGE = 25, //权限没有变化

        EVVIRIA_HTTP_ERROR_400 = 400,
        EVVIRIA_HTTP_ERROR_401 = 401,
        EVVIRIA_HTTP_ERROR_402 = 402,
        EVVIRIA_HTTP_ERROR_404 = 404,
        EVVIRIA_HTTP_ERROR_405 = 405,
        EVVIRIA_HTTP_ERROR_406 = 406,
        EVVIRIA_HTTP_ERROR_407 = 407,
        EVVIRIA_HTTP_ERROR_408 = 408,
        EVVIRIA_HTTP_ERROR_409 = 409,
        EVVIRIA_HTTP_ERROR_500 = 500,
        EVVIRIA_HTTP_ERROR_501 = 501,
        EVVIRIA_HTTP_ERROR_502 = 502,
        EVVIRIA_HTTP_ERROR_503 = 503,
        EVVIRIA_HTTP_ERROR_504 = 504,
        EVVIRIA_HTTP_ERROR_505 = 505,

        //手机
        EVVIRIA_CODE_PHONE_FREQUENT = 1004,  //操作频繁
        EVVIRIA_CODE_CHECK_ERROR = 1005, //校验码错误
        EVVIRIA_SN_EXPIRE = 1401, //软件认证码过期
        EVVIRIA_SN_UPPER_LIMIT = 1402, //软件认证码达到使用上限
        EVVIRIA_SN_NOT_SUPPORT_VERSION = 1403,  //软件认证码不支持的软件版本
        EVVIRIA_SN_NOT_EXIST = 1404, //软件认证码不存在
        EVVIRIA_SN_MAC_OR_PUID_EMPTY = 1405,  //软件认证码Mac地址和硬盘序列号为空
        EVVIRIA_SN_ENCRYPT_VERSION_EMPTY = 1406, //软件认证码加密版本为空
        EVVIRIA_SN_ENCRYPT_NOT_EXIST = 1407, //软件认证码加密版本不存在
        EVVIRIA_SN_NOT_ACTIVED = 1408, //软件认证码未生效
        EVVIRIA_SN_REFUNDED = 1409,
        EVVIRIA_SN_ENCRYPT_KEY_EMPTY = 1410, //软件认证码加密Key为空
        EVVIRIA_SN_OLD_SN_NOT_EXIST = 1411,
        EVVIRIA_SN_NOT_MODIFY = 1412,
        EVVIRIA_SN_MAC_UUID_PUID_EMPTY = 1413,
        EVVIRIA_SN_UUID_PUID_EMPTY = 1414,
        EVVIRIA_SN_MAC_PUID_EMPTY = 1415, //软件认证码Mac地址和硬盘序列号为空
        EVVIRIA_SN_HAS_RETURN = 1416,
        EVVIRIA_SN_NOT_EFFECTIVE = 1420,
        EVVIRIA_SN_HAS_EXPIRE = 1421,
        EVVIRIA_SN_SERVER_ERROR = 1500,
        EVVIRIA_SN_EMPTY = 1600,
        EVVIRIA_MAC_PUID_CHECK_ERROR = 1601,

        //邮箱
        EVVIRIA_CODE_PHONE_BOUND = 2006, // 手机号已经绑定账户
        EVVIRIA_CODE_ACTIVATE_PHONE_LIMIT = 5028, //  短信发送次数限制
        EVVIRIA_CODE_ACTIVATE_JOINED = 5029, // 邀请者已加入激活码使用者的企业
        EVVIRIA_CODE_ACTIVATE_EMIAL_LIMIT = 5032, // 邮件发送次数限制
        EVVIRIA_CODE_ACTIVATE_COMPANY_LIMIT = 5033 // 企业申请
    };
}
