/*
 * Detects whether the process was started by the app named in UNLIMITED_APP_NAME and keeps that
 * parent's authorization state in static properties. AuthorizeCheck reads a command-line argument,
 * decrypts it, parses it as a query string and checks that the named parent process is running
 * before copying language, account, channel and port. AppTcpConnectWithUnlimited depends on the
 * launch flag and port that AuthorizeCheck sets. It opens one local TCP listener and sends the
 * parent a request that carries the local port. Replies arriving on that listener are dispatched
 * to the OnLanguageChanged and OnActivatedStatusChanged callbacks.
 */
using Zenvitor.CommUtilities.Base.V2.Helpers;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Net;
using System.Reflection;
using System.Web;

namespace Zenvitor.CommUtilities.Base.V2.Unlimited
{
    public class UnlimitedClient
    {
        /// <summary>
        /// The parent process name must start with this string for its arguments to be accepted.
        /// </summary>
        public const string UNLIMITED_APP_NAME = "Zenvitor Unlimited";
        internal const string UNLIMITED_SETUP_GUID = "c03dc130-3664-4210-b9b2-3d35a08c76f5";
        internal const int UNLIMITED_PRODUCT_ID = 120;

        /// <summary>
        /// Unlimited启动标志 
        /// </summary>
        public static bool LaunchedByUnlimited
        {
            // Set as soon as a matching argument is seen, before the parent process is checked,
            // and never reset.
            get;
            private set;
        } = false;

        /// <summary>
        /// app授权状态，是否仅使用账号授权
        /// </summary>
        public static bool AuthorizedPassportOnly
        {
            // Copies AuthorizeCheck's OnlyUsePassport flag once a payload with a positive parent
            // id is parsed.
            get;
            private set;
        } = false;

        /// <summary>
        /// Unlimited version
        /// </summary>
        public static string UnlimitedAppVersion
        {
            get;
            private set;
        } = null;

        /// <summary>
        /// 授权主程序的语言
        /// </summary>
        public static string AuthorizedAppLanguage
        {
            get;
            private set;
        }

        /// <summary>
        /// 授权主程序的账号，如果该字段为空则 Authorized 为 false
        /// </summary>
        public static string AuthorizedUserEmail
        {
            get;
            private set;
        } = null;

        /// <summary>
        /// 授权APP的激活类型
        /// </summary>
        public static string AuthorizedAppType
        {
            get;
            private set;
        }

        /// <summary>
        /// 授权APP的端口
        /// </summary>
        public static int UnlimitedAppTcpPort
        {
            // Stays 0 unless the payload carries a port; while it is 0, AppTcpConnectWithUnlimited
            // sends nothing.
            get;
            private set;
        } = 0;

        /// <summary>
        /// unlimited 授权状态
        /// </summary>
        public static bool Authorized
        {
            // Becomes true only when the payload has a non-empty email, and is never set back to
            // false.
            get;
            private set;
        } = false;

        /// <summary>
        /// APP语言变化的回调通知
        /// </summary>
        public static Action<string> OnLanguageChanged
        {
            get;
            // Both callbacks are invoked from AppReceivedUnlimitedTcpData when a matching message
            // arrives.
            set;
        } = null;

        /// <summary>
        /// APP激活状态变化的回调通知
        /// </summary>
        public static Action OnActivatedStatusChanged
        {
            get;
            set;
        } = null;

        public static void AuthorizeCheck(bool OnlyUsePassport = false, string[] CommandLineArgs = null)
        {
            try
            {
                // Passing CommandLineArgs replaces the process arguments entirely.
                var args = Environment.GetCommandLineArgs();
                if (CommandLineArgs != null) {
                    args = CommandLineArgs;
                }

                if (args != null)
                {
                    foreach (var e in args)
                    {
                        // Every argument with this exact prefix is processed, so a later match
                        // overwrites fields set by an earlier one.
                        if (e.StartsWith("UmlimitedArgs="))
                        {
                            LaunchedByUnlimited = true;
                            // The rest of the argument is decrypted and read as a query string
                            // such as "parent=1234&lang=French&port=5000".
                            var app_info = HttpUtility.ParseQueryString(Utils.DecryptString(e.Replace("UmlimitedArgs=", "")));
                            var app_info_dic = Utils.NameValueCollectionToDictionary(app_info, true);
                            var parent_id = Utils.ConvertToInt(Utils.GetValueFromDictionary(app_info_dic, "parent", 0).ToString());
                            // A payload with no entries or a non-positive parent id is ignored
                            // apart from the launch flag.
                            if (app_info_dic != null && app_info_dic.Count > 0 && parent_id > 0)
                            {
                                AuthorizedPassportOnly = OnlyUsePassport;

                                //parent_id 是进程启动参数传递的Unlimited进程ID
                                var parent_proc = Utils.GetProcessByID(parent_id);
                                // If no process has that id or its name lacks the prefix, only
                                // "not running" is logged, and the language, account, channel and
                                // port stay as they were.
                                if (parent_proc != null && parent_proc.ProcessName.StartsWith(UNLIMITED_APP_NAME))
                                {
                                    UnlimitedAppVersion = Utils.GetFileVersion(parent_proc.StartInfo.FileName);
                                    // Missing keys default to "English" for the language, empty
                                    // strings for email and channel, and 0 for the port.
                                    AuthorizedAppLanguage = Utils.GetValueFromDictionary(app_info_dic, "lang", "English").ToString();
                                    AuthorizedUserEmail = Utils.GetValueFromDictionary(app_info_dic, "email", "").ToString();
                                    AuthorizedAppType = Utils.GetValueFromDictionary(app_info_dic, "channel", "").ToString();
                                    UnlimitedAppTcpPort = Utils.ConvertToInt(Utils.GetValueFromDictionary(app_info_dic, "port", 0).ToString());

                                    if (!string.IsNullOrEmpty(AuthorizedUserEmail))
                                    {
                                        Authorized = true;
                                    }
                                    LogHelper.Info(MethodBase.GetCurrentMethod().DeclaringType.FullName, $"AuthorizedAppLanguage: {AuthorizedAppLanguage}, AuthorizedUserEmail: {AuthorizedUserEmail}, AuthorizedAppType: {AuthorizedAppType}, Authorized: {Authorized}");
                                }
                                else
                                {
                                    LogHelper.Info(MethodBase.GetCurrentMethod().DeclaringType.FullName, $"{UNLIMITED_APP_NAME} not running");
                                }
                            }
                        }
                    }
                }
            }
            catch(Exception e)
            {
                LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, e.ToString());
            }
            // Runs on every call after the try block, whether or not any argument was found or
            // parsed.
            Utils.FixHostsEntryForSupportDomain();
        }

        /// <summary>
        /// 开启应用和Unlimited的TCP端口通信
        /// </summary>
        public static void AppTcpConnectWithUnlimited(string type, int appId)
        {
            // Works only when launched by the parent with a positive port. Each call sends a
            // request built from type and a pair of appId and the local listening port, so the
            // parent receives the port this process listens on.
            try
            {
                if (LaunchedByUnlimited && UnlimitedAppTcpPort > 0) //从Unlimited启动，开启跟Unlimited的TCP通信
                {
                    // The listener is created, subscribed and started on the first call only;
                    // later calls reuse it.
                    if (m_client_easy_tcp == null)
                    {
                        m_client_easy_tcp = new EasyTcp();
                        m_client_easy_tcp.OnDataReceived += AppReceivedUnlimitedTcpData;
                        m_client_easy_tcp.StartListen();
                    }

                    var request = new Tuple<string, Tuple<int, int>>(type, new Tuple<int, int>(appId, m_client_easy_tcp.Port));
                    m_client_easy_tcp.SendData(request, UnlimitedAppTcpPort);
                }
            }
            catch(Exception e)
            {
                LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, e.ToString());
            }
        }

        /// <summary>
        /// The single listener shared by all calls; it stays null until the first successful
        /// connect.
        /// </summary>
        private static EasyTcp m_client_easy_tcp = null;

        /// <summary>
        /// 应用从Unlimited收到的通信数据
        /// </summary>
        private static void AppReceivedUnlimitedTcpData(EndPoint sender, string e)
        {
            try
            {
                // Expects a JSON object with "K" naming the message and "V" holding its data.
                // Removing "Response" lets "OnLanguageChangedResponse" and "OnLanguageChanged"
                // dispatch the same way. Unknown names only get logged, and malformed input is
                // caught and logged as an error.
                JObject json = (JObject)JsonConvert.DeserializeObject(e);
                var reqType = Utils.GetJsonValueFromKey(json, "K", null).ToString().Replace("Response", "");
                var data = (JObject)json["V"];
                switch (reqType)
                {
                    case "OnLanguageChanged":
                        // A message without "Language" reports "English".
                        var langName = Utils.GetJsonValueFromKey(data, "Language", "English").ToString();
                        OnLanguageChanged?.Invoke(langName);
                        break;
                    case "OnActivatedStatusChanged":
                        OnActivatedStatusChanged?.Invoke();
                        break;
                }
                LogHelper.Info(MethodBase.GetCurrentMethod().DeclaringType.FullName, e);
            }
            catch(Exception ef)
            {
                LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, ef.ToString());
            }
        }
    }
}
