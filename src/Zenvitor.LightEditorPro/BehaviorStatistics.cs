/*
 * Builds usage events as string dictionaries and submits them as JSON. The public helpers collect
 * a few event fields and pass them through a RealTimeSetDataNew overload to a private
 * RealTimeUpdateBehaviorNew. That method adds shared fields such as version, language, country and
 * a timestamp, serializes the result as {"data":[{...}]}, and sends it either through Report or
 * through SubmitUserBehaviorService depending on App.IsDll. Separately, UploadUserBehaviorData
 * submits the whole Behavior.data file from a background thread, and OSVer caches a readable
 * Windows name for the payload.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using log4net;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using Zenvitor.CommUtilities;

namespace Zenvitor.LightEditorPro
{
    static class BehaviorStatistics
    {
        /// <summary>
        /// Local file that UploadUserBehaviorData submits as a whole; it sits under the per-user
        /// application data folder.
        /// </summary>
        public static readonly string DataFile = Path.Combine(AppSettings.UserAppDataPath, "Behavior.data");

        static readonly ILog log = LogManager.GetLogger(typeof(BehaviorStatistics));

        /// <summary>
        /// 获取操作系统版本字符串
        /// </summary>
        private static string osVer;
        /// <summary>
        /// Computed on first read and cached in osVer: version 6.1 gives Windows 7, 6.2 gives
        /// Windows 8, 6.3 gives Windows 8.1. Any other version leaves osVer null, so the property
        /// then returns null and repeats the check on every read.
        /// </summary>
        public static string OSVer
        {
            get
            {
                if (string.IsNullOrEmpty(osVer))
                {
                    //转换成字符串形式
                    var v = Environment.OSVersion.Version;

                    //先比较主版本号
                    if (v.Major == 6 && v.Minor == 1)//Win7系列
                        osVer = "Windows 7";
                    else if (v.Major == 6 && v.Minor == 2)//Win8系列
                        osVer = "Windows 8";
                    else if (v.Major == 6 && v.Minor == 3)//Win8.1系列
                        osVer = "Windows 8.1";
                    else if (v.Major == 10 && v.Minor == 0)//10 / 11
                    {
                        // Version 10.0 is shared by both systems, so the build decides: build
                        // 19045 gives Windows 10, build 22621 gives Windows 11.
                        if (v.Build >= 22000)
                            osVer = "Windows 11";
                        else
                            osVer = "Windows 10";
                    }
                }
                return osVer;
            }
        }

        /// <summary>
        /// Passes the caller's own dictionary on, so the shared fields are added into that instance
        /// and it must not already contain any of their keys.
        /// </summary>
        public static void RealTimeSetDataNew(Dictionary<string, string> dic)
        {
            RealTimeUpdateBehaviorNew(dic);
        }

        /// <summary>
        /// Copies only entries whose key and value are both strings into a new dictionary, so
        /// {"a":"1","b":2} forwards just a=1; later duplicates overwrite earlier ones, and the
        /// caller's IDictionary is left unchanged.
        /// </summary>
        public static void RealTimeSetDataNew(IDictionary idic)
        {
            Dictionary<string, string> dic = new Dictionary<string, string>();
            string name, value;
            foreach (DictionaryEntry de in idic)
            {
                if ((name = de.Key as string) != null && (value = de.Value as string) != null)
                {
                    dic[name] = value;
                }
            }

            RealTimeUpdateBehaviorNew(dic);
        }

        public static void RealTimeSetDataNew(string key, string value)
        {
            RealTimeUpdateBehaviorNew(key, value);
        }

        public static void RealTimeSetDataNew(Dictionary<string, string> dic, int appid)
        {
            RealTimeUpdateBehaviorNew(dic, appid);
        }

        #region 根据提供规范生成的用户行为统计数据
        /// <summary>
        /// 批量上传用户行为记录数据
        /// </summary>
        public static void UploadUserBehaviorData()
        {
            // Debug mode uploads nothing.
            if (App.IsDebugMode)
                return;

            DateTime now = DateTime.Now;

            Thread thread = null;
            // The loop creates and starts the upload thread on its first pass only, then keeps
            // spinning until three seconds have passed since entry, so the caller returns after
            // about three seconds whether or not the upload has finished.
            while (DateTime.Now.Subtract(now).TotalSeconds < 3)
            {
                if (thread == null)
                {
                    thread = new Thread(() =>
                    {
                        log.InfoFormat("UploadUserBehaviorData: {0}.", "startupload");
                        // An empty completion handler is attached on each run, so the completion
                        // result is not used here.
                        SubmitUserBehaviorService.OnSubmitUserBehaviorDataCompleted += (m, n) => { };
                        Zenvitor.CommUtilities.Native.SubmitUserBehaviorService.SubmitUserBehaviorData(DataFile, false);
                        log.InfoFormat("UploadUserBehaviorData: {0}.", "endupload");
                    });
                    thread.IsBackground = true;
                    thread.Start();
                }
            }
        }

        /// <summary>
        /// 发送统计数据，统计特殊数据
        /// </summary>
        /// <param name="dic">字典数据</param>
        public static void RealTimeUpdateBehaviorSimple(Dictionary<string, string> dic)
        {
            // Whole seconds since the Unix epoch, taken as local now minus the epoch converted to
            // local time; a moment 90.7 seconds after the epoch yields 90.
            DateTime date1970 = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1));
            long time_stamp = (long)(DateTime.Now - date1970).TotalSeconds;

            // Adds into the caller's dictionary; a key that is already present makes Add throw
            // ArgumentException, and this method has no catch, so the exception reaches the
            // caller.
            dic.Add("version", App.Version);
            dic.Add("apptype", AppSettings.AppType); // 区分是否是免安装版本
            dic.Add("country", RegionInfo.CurrentRegion.EnglishName);
            dic.Add("time_stamp", time_stamp.ToString());
            string jsonString = JsonConvert.SerializeObject(new { data = new[] { dic } });

            SubmitUserBehaviorService.SubmitUserBehaviorData(jsonString);
        }

        /// <summary>
        /// Per-instance tally of hotkey strings: the first use of "Ctrl+S" stores 1 and each later
        /// use adds one; null or empty strings are ignored.
        /// </summary>
        internal class BehaviorsHotkey
        {
            private Dictionary<string, int> hotkeysUsage = new Dictionary<string, int>();

            public void CountHotkeyUsage(string hotkey)
            {
                if (!string.IsNullOrEmpty(hotkey))
                {
                    if (hotkeysUsage.ContainsKey(hotkey))
                    {
                        hotkeysUsage[hotkey] += 1;
                    }
                    else
                    {
                        hotkeysUsage.Add(hotkey, 1);
                    }
                }
            }
        }

        /// <summary>
        /// 发送统计数据（根据最新规范制定）
        /// </summary>
        /// <param name="dic">字典数据</param>
        private static void RealTimeUpdateBehaviorNew(Dictionary<string, string> dic)
        {
            // Every failure, including an ArgumentException from a duplicate key or an error while
            // submitting, is swallowed, so a failed event is dropped without notice.
            try
            {
                DateTime date1970 = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1));
                long time_stamp = (long)(DateTime.Now - date1970).TotalSeconds;

                dic.Add("version", App.Version);
                dic.Add("apptype", AppSettings.AppType); // 区分是否是免安装版本
                dic.Add("language", AppSettings.Language);
                dic.Add("country", RegionInfo.CurrentRegion.EnglishName);
                dic.Add("appid", CommNative.CommAppInfo.AppID.ToString());
                dic.Add("os_version", OSVer);
                dic.Add("time_stamp", time_stamp.ToString());
                // user_id and is_vip appear only for a logged-in user; is_vip holds the bool text
                // "True" or "False".
                if (VipInfo.IsLogin)
                {
                    dic.Add("user_id", VipInfo.Uid);
                    dic.Add("is_vip", VipInfo.IsActived.ToString());
                }
                dic.Add("device_id", CommUtilities.Native.CommNative.CommAppInfo.GUID);
                // The single dictionary is wrapped in a data array, for example
                // {"data":[{"action":"click","page":"toolbar",...}]}.
                string jsonString = JsonConvert.SerializeObject(new { data = new[] { dic } });

                // Exactly one route is used: Report with the argument 531 when running as a DLL,
                // otherwise SubmitUserBehaviorService.
                if (App.IsDll)
                {
                    Zenvitor.CommUtilities.Report.SubmitUserBehaviorData(jsonString, 531);
                }
                else
                {
                    SubmitUserBehaviorService.SubmitUserBehaviorData(jsonString);
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Sends the same payload through both SubmitUserBehaviorService and Report, the latter
        /// with the caller's appid. It adds fewer shared fields than the single-argument overload
        /// and has no catch.
        /// </summary>
        private static void RealTimeUpdateBehaviorNew(Dictionary<string, string> dic, int appid)
        {
            DateTime date1970 = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1));
            long time_stamp = (long)(DateTime.Now - date1970).TotalSeconds;

            dic.Add("version", App.Version);
            dic.Add("apptype", AppSettings.AppType); // 区分是否是免安装版本
            dic.Add("language", AppSettings.Language);
            dic.Add("country", RegionInfo.CurrentRegion.EnglishName);
            dic.Add("time_stamp", time_stamp.ToString());
            string jsonString = JsonConvert.SerializeObject(new { data = new[] { dic } });
            SubmitUserBehaviorService.SubmitUserBehaviorData(jsonString);
            Zenvitor.CommUtilities.Report.SubmitUserBehaviorData(jsonString, appid);
        }

        private static void RealTimeUpdateBehaviorNew(string key, string value)
        {
            DateTime date1970 = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1));
            long time_stamp = (long)(DateTime.Now - date1970).TotalSeconds;
            // Starts from the one-entry dictionary {key: value}. A null key, or a key equal to any
            // field added below, throws, and the event is not sent.
            Dictionary<string, string> dic = new[] { new { key, value } }.ToDictionary(items => items.key, items => items.value);
            dic.Add("version", App.Version);
            dic.Add("apptype", AppSettings.AppType); // 区分是否是免安装版本
            dic.Add("language", AppSettings.Language);
            dic.Add("time_stamp", time_stamp.ToString());
            dic.Add("country", RegionInfo.CurrentRegion.EnglishName);
            if (VipInfo.IsLogin)
            {
                // This overload uses the key userID, where the dictionary overload uses user_id.
                dic.Add("userID", VipInfo.Uid);
            }
            string jsonString = JsonConvert.SerializeObject(new { data = new[] { dic } });

            if (App.IsDll)
            {
                Zenvitor.CommUtilities.Report.SubmitUserBehaviorData(jsonString, 531);
            }
            else
            {
                SubmitUserBehaviorService.SubmitUserBehaviorData(jsonString);
            }
        }

        /// <summary>
        /// Returns 0 for null, empty, non-numeric or out-of-range text: "42" gives 42 and "4x"
        /// gives 0, so a real "0" cannot be told apart from a failed parse.
        /// </summary>
        public static long StrToLong(string str)
        {
            long Q = 0;

            if (!string.IsNullOrEmpty(str) && long.TryParse(str, out Q))
                return Q;
            else
                return 0;
        }
        /// <summary>
        /// 视频工具包页面按钮操作数据统计。
        /// </summary>
        /// <param name="action">操作，如：show or  click</param>
        /// <param name="page">页面，如：toolbar, progresstip, toolspage</param>
        /// <param name="button">按钮，该操作点击的按钮</param>
        public static void VideotoolsPageButton(string action, string page, string button = "")
        {
            // Falls back to "home" when the locator, the main view model or the current function
            // is missing, or when the Id is empty.
            var functionId = ViewModelLocator.Instance?.Main?.CurrentFunction?.Id;
            functionId = string.IsNullOrEmpty(functionId) ? "home" : functionId;
            Dictionary<string, string> dic = new Dictionary<string, string>()
            {
                {"action",action },
                {"page",page },
                {"button",button },
                {"func_name",functionId }
            };

            RealTimeSetDataNew(dic);
        }

        /// <summary>
        /// 视频工具包输入数据统计。
        /// </summary>
        /// <param name="format">视频格式名称。</param>
        /// <param name="size">视频大小。</param>
        /// <param name="time">视频时长。</param>
        /// <param name="filename">视频文件名称。</param>
        public static void VideotoolsInput(string format, string size, string time, string filename = "")
        {
            // Uses the same "home" fallback as VideotoolsPageButton; an omitted filename is sent
            // as an empty string rather than left out.
            var functionId = ViewModelLocator.Instance?.Main?.CurrentFunction?.Id;
            functionId = string.IsNullOrEmpty(functionId) ? "home" : functionId;
            Dictionary<string, string> dic = new Dictionary<string, string>()
            {
                {"format",format },
                {"size",size },
                {"time",time },
                {"filename",filename },
                {"func_name",functionId }
            };

            RealTimeSetDataNew(dic);
        }

        public static void UploadPurchaseInfo(string purchaseEvent, string sourceFrom = "", string produceid = "")
        {
            // Debug mode records nothing.
            if (App.IsDebugMode)
            {

            }
            else
            {
                // An explicit sourceFrom wins; otherwise the current function Id is used, or
                // "home".
                if (string.IsNullOrEmpty(sourceFrom))
                {
                    sourceFrom = ViewModelLocator.Instance?.Main?.CurrentFunction?.Id;
                    sourceFrom = string.IsNullOrEmpty(sourceFrom) ? "home" : sourceFrom;
                }
                var dic = new Dictionary<string, string>()
                {
                    {"purchase_event",purchaseEvent },
                    {"func_name",sourceFrom }
                };

                // produceid is sent only when non-empty; otherwise the key is absent rather than
                // blank.
                if (!string.IsNullOrEmpty(produceid))
                {
                    dic.Add("produceid", produceid);
                }
                RealTimeSetDataNew(dic);
            }
        }
        #endregion
    }
}
