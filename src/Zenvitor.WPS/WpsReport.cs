/*
 * Wraps a native telemetry library so the app can start it, build events as native handles and
 * submit them. Init loads and starts the library once through the WPS class and records success in
 * isInit. Later Init calls only update the account ID. A caller gets a handle from CreateEvent,
 * fills it with InsertValue, submits it with PostCommonEvent or SendCommonEvent, and releases it
 * with DestroyEvent. The submit and account methods return 4 while the library is not started, and
 * -1 when the native call throws a managed exception.
 */
using System;
using System.Runtime.InteropServices;

namespace Zenvitor.WPS
{
    public static class WpsReport
    {
        const string kdcsdk_remix = "wpsremixsdk.dll";

        /// <summary>
        /// Passed as the first argument to WPS.wa_dcrm_init on the first successful start.
        /// </summary>
        private const string szCipherVer = "1.0.0";
        /// <summary>
        /// Static initialisers, so a new random GUID string is created each time the type is loaded
        /// in a process.
        /// </summary>
        public static string SzGuid = Guid.NewGuid().ToString();
        public static string SzDeviceId = Guid.NewGuid().ToString();
        /// <summary>
        /// Overwritten on every Init call, even when starting the library fails.
        /// </summary>
        public static string SzAccountID = "";
        
        [DllImport(kdcsdk_remix)]
        static extern int dcrm_init([MarshalAs(UnmanagedType.LPWStr)]string szCipherVer, [MarshalAs(UnmanagedType.LPWStr)]
										    string szCipherToken, [MarshalAs(UnmanagedType.LPWStr)]string szAppVersion,
										    [MarshalAs(UnmanagedType.LPWStr)]string szAppChannel, [MarshalAs(UnmanagedType.LPWStr)]
										    string szGuid, [MarshalAs(UnmanagedType.LPWStr)]string szDeviceId,
                                            [MarshalAs(UnmanagedType.LPWStr)] string szAccountID, IntPtr customHeadHandle);

        [DllImport(kdcsdk_remix)]
        static extern int dcrm_uninit();

        [DllImport(kdcsdk_remix)]
        static extern IntPtr dcrm_create_event();

        [DllImport(kdcsdk_remix)]
        static extern int dcrm_insert_value(IntPtr handle, [MarshalAs(UnmanagedType.LPWStr)]string szKey,
												[MarshalAs(UnmanagedType.LPWStr)]string szValue);

        [DllImport(kdcsdk_remix)]
        static extern int dcrm_destroy_event(IntPtr handle);

        [DllImport(kdcsdk_remix)]
        static extern int dcrm_post_common_event([MarshalAs(UnmanagedType.LPWStr)]string szEventName, IntPtr dataHandle);

        [DllImport(kdcsdk_remix)]
        static extern int dcrm_send_common_event([MarshalAs(UnmanagedType.LPWStr)]string szEventName, IntPtr dataHandle,
												int timeout);

        [DllImport(kdcsdk_remix)]
        static extern int dcrm_update_account([MarshalAs(UnmanagedType.LPWStr)]string szAccountID);
        
        /// <summary>
        /// Set only from the native start result in Init and cleared by Uninit. PostCommonEvent,
        /// SendCommonEvent and UpdateAccount check it before calling native code.
        /// </summary>
        static bool isInit = false;
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(WpsReport));
		/// <summary>
		/// Held by Init so that two threads cannot both see isInit false and load and start the
		/// library twice.
		/// </summary>
		static object mutexObj = new object();

        public static void Init(IntPtr WPS_LOGININFO_t, string szAccountID, string wpsDataToken)
        {
            lock (mutexObj)
            { 
                try
                {
                    SzAccountID = szAccountID;
                    log.InfoFormat("WpsReport, Init");
                    // A failed start leaves isInit false, so the next Init call retries loading
                    // and starting rather than updating the account.
                    if (!isInit)
                    {
                        WPS.wa_dcrm_load();
                        // init sdk
                        int res = WPS.wa_dcrm_init(szCipherVer, wpsDataToken, WPS_LOGININFO_t, IntPtr.Zero);
                        // Only a native result of 0 counts as started; any other code leaves
                        // isInit false.
                        isInit = res == 0;
                        WPS.WriteLogInfo(string.Format("WpsReport, Init:{0}.", isInit ? "Success" : "Fail"));
                        log.InfoFormat("WpsReport, Init:{0}.", isInit ? "Success" : "Fail");
                    }
                    else
                    {
                        // When the library is already started, the new account is pushed to it.
                        // The result code is ignored, so the log line reports only the earlier
                        // start state.
                        UpdateAccount(szAccountID);
                        WPS.WriteLogInfo(string.Format("WpsReport Update, Init:{0}.", isInit ? "Success" : "Fail"));
                        log.InfoFormat("WpsReport Update, Init:{0}.", isInit ? "Success" : "Fail");
                    }
                }
                catch (Exception e)
                {
                    WPS.WriteLogInfo(string.Format("WpsReport, Init:{0}.", e.ToString()));
                    log.InfoFormat("WpsReport, Init:{0}.", e.ToString());
                }
            }
        }

        public static void Uninit()
        {
            // Does nothing unless a start succeeded. isInit is cleared even when dcrm_uninit
            // returns non-zero, so a later Init will load and start the library again.
            if (isInit)
            {
                int res = dcrm_uninit();
                isInit = false;
                WPS.WriteLogInfo(string.Format("WpsReport, Uninit:{0}.", res == 0 ? "Success" : "Fail"));
                log.InfoFormat("WpsReport, Uninit:{0}.", res == 0 ? "Success" : "Fail");
            }
        }

        /// <summary>
        /// Not gated on isInit or wrapped in try, so a missing library or entry point throws to the
        /// caller.
        /// </summary>
        public static IntPtr CreateEvent()
        {
            return dcrm_create_event();
        }

        /// <summary>
        /// Passes the handle from CreateEvent and the key and value straight through, returning the
        /// native code unchanged.
        /// </summary>
        public static int InsertValue(IntPtr handle, string key, string value)
        {
			return dcrm_insert_value(handle, key, value);
        }

        /// <summary>
        /// Exceptions from the native call are logged and mapped to -1, so the caller always gets a
        /// result code.
        /// </summary>
        public static int DestroyEvent(IntPtr handle)
        {
            try
            {
                return dcrm_destroy_event(handle);
            }
            catch (Exception e)
            {
                log.ErrorFormat("WpsReport, DestroyEvent:{0}.", e.ToString());
                return -1;
            }
        }

        /// <summary>
        /// Returns 4 before start, -1 if the call throws, otherwise the native result.
        /// </summary>
        public static int PostCommonEvent(string eventName, IntPtr handle)
        {
            // 公有事件上报需要RemixSDK初始化
            if (!isInit)
            {
                return 4;
            }
            int ret;
            try
            {
				ret = dcrm_post_common_event(eventName, handle);
            }
            catch (Exception e)
            {
                log.ErrorFormat("WpsReport, PostCommonEvent:{0}.", e.ToString());
                ret = -1;
            }
            return ret;
        }

        /// <summary>
        /// Same gating and error mapping as PostCommonEvent. The timeout is passed through to
        /// native code unchanged.
        /// </summary>
        public static int SendCommonEvent(string eventName, IntPtr handle, int timeout)
        {
            // 公有事件上报需要RemixSDK初始化
            if (!isInit)
            {
                return 4;
            }
            int ret;
            try
            {
                ret = dcrm_send_common_event(eventName, handle, timeout);
            }
            catch (Exception e)
            {
                log.ErrorFormat("WpsReport, SendCommonEvent:{0}.", e.ToString());
                ret = -1;
            }
            return ret;
        }

        /// <summary>
        /// Also reached from Init on repeat calls; the same 4 and -1 codes apply.
        /// </summary>
        public static int UpdateAccount(string accountID)
        {
            // 公有事件上报需要RemixSDK初始化
            if (!isInit)
            {
                return 4;
            }
            int ret;
            try
            {
                ret = dcrm_update_account(accountID);
            }
            catch (Exception e)
            {
                log.ErrorFormat("WpsReport, UpdateAccount:{0}.", e.ToString());
                ret = -1;
            }
            return ret;
        }
    }
    
}
