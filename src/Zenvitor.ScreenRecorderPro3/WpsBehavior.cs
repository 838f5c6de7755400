/*
 * Reports behavior events through the WpsReport native interface, but the submit and send methods
 * do so only when App.IsWPS is set and otherwise return at once. Each report creates an event
 * handle, inserts the key/value pairs and then a "src" value from App.IsWpsSrc. It then passes the
 * handle to PostCommonEvent, or for SendWpsBehaviorData to SendCommonEvent with a timeout, and
 * destroys it afterwards. WpsSendData holds one event, one key and one value. CalculateMD5 is a
 * standalone file-hashing helper.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.WPS;
using log4net;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using static Zenvitor.ScreenRecorderPro3.BehaviorStatistics;

namespace Zenvitor.ScreenRecorderPro3
{
    public class WpsBehavior
    {
        static ILog log = LogManager.GetLogger(typeof(WpsBehavior));

        public static void SubmitWpsBehaviorData(WPSSendEvent sendEvent, WpsSendKey sendKey, string sendValue)
        {
            if (!App.IsWPS)
            {
                return;
            }

            submitWpsData(new WpsSendData(sendEvent, sendKey, sendValue));
        }

        public static void SubmitWpsBehaviorData(WpsSendData sendData)
        {
            if (!App.IsWPS)
            {
                return;
            }
            submitWpsData(sendData);
        }

        public static void SubmitWpsBehaviorData(List<WpsSendData> sendDatas)
        {
            if (!App.IsWPS)
            {
                return;
            }
            submitWpsData(sendDatas);
        }

        /// <summary>
        /// Goes through SendCommonEvent instead of PostCommonEvent, passing the timeout, 1000 by
        /// default, unchanged.
        /// </summary>
        public static void SendWpsBehaviorData(WpsSendData sendData, int timeOut = 1000)
        {
            if (!App.IsWPS)
            {
                return;
            }
            sendSubmitWpsData(sendData, timeOut);
        }

        public static bool SendWpsBehaviorUser()
        {
            return true;
        }

        /// <summary>
        /// Streams the file and returns its 16-byte MD5 digest as 32 uppercase hex digits, two per
        /// byte from "X2". The stream and the hasher are disposed on return, and File.OpenRead
        /// throws if the path cannot be opened.
        /// </summary>
        public static string CalculateMD5(string filePath)
        {
            using (var md5 = MD5.Create())
            {
                using (var stream = File.OpenRead(filePath))
                {
                    byte[] hash = md5.ComputeHash(stream);

                    StringBuilder sb = new StringBuilder();
                    for (int i = 0; i < hash.Length; i++)
                    {
                        sb.Append(hash[i].ToString("X2"));
                    }
                    return sb.ToString();
                }
            }
        }
        /// <summary>
        /// Creates one handle per distinct SendEvent holding the pairs of every item with that
        /// event, so three items for two events post two events. An empty list posts nothing.
        /// </summary>
        private static void submitWpsData(List<WpsSendData> sendDatas)
        {
            var sendEvents = sendDatas.Select(o => o.SendEvent).Distinct().ToList();
            sendEvents.ForEach(o =>
            {
                IntPtr handle = WpsReport.CreateEvent();

                sendDatas.Where(p => p.SendEvent == o).ToList().ForEach(k =>
                {
                    WpsReport.InsertValue(handle, k.SendKey.ToString(), k.SendValue);
                });
                WpsReport.InsertValue(handle, "src", App.IsWpsSrc);
                WpsReport.PostCommonEvent(o.ToString(), handle);
                // The handle is released after posting and must not be used again.
                WpsReport.DestroyEvent(handle);

            });
        }

        private static void submitWpsData(WpsSendData sendDatas)
        {
            IntPtr handle = WpsReport.CreateEvent();
            WpsReport.InsertValue(handle, sendDatas.SendKey.ToString(), sendDatas.SendValue);
            WpsReport.InsertValue(handle, "src", App.IsWpsSrc);
            WpsReport.PostCommonEvent(sendDatas.SendEvent.ToString(), handle);
            WpsReport.DestroyEvent(handle);
        }

        private static void sendSubmitWpsData(WpsSendData sendDatas, int timeOut)
        {
            IntPtr handle = WpsReport.CreateEvent();
            WpsReport.InsertValue(handle, sendDatas.SendKey.ToString(), sendDatas.SendValue);
            WpsReport.InsertValue(handle, "src", App.IsWpsSrc);
            WpsReport.SendCommonEvent(sendDatas.SendEvent.ToString(), handle, timeOut);
            WpsReport.DestroyEvent(handle);
        }
    }

    /// <summary>
    /// The parameterless constructor leaves both enums at their default values and SendValue null
    /// until the properties are set.
    /// </summary>
    public class WpsSendData
    {
        public WpsSendData()
        {
        }
        public WpsSendData(WPSSendEvent sendEvent, WpsSendKey sendKey, string sendValue)
        {
            SendEvent = sendEvent;
            SendKey = sendKey;
            SendValue = sendValue;
        }

        public WPSSendEvent SendEvent { get; set; }

        public WpsSendKey SendKey { get; set; }

        public string SendValue { get; set; }
    }
}
