/*
 * Reports behavior statistics events through the WpsReport library and checks the signer of a
 * native DLL. Each public Submit and Send method returns at once unless App.IsWPS is true and
 * App.IsDebugMode is false. Every event follows the same handle cycle: CreateEvent, InsertValue
 * for each key and value, post or send under the event's enum name, then DestroyEvent. The Submit
 * paths use PostCommonEvent, while SendWpsBehaviorData uses SendCommonEvent with a timeout, which
 * its own comment says blocks the current thread.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Zenvitor.LightEditorPro
{
    public class WpsBehavior
    {
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(WpsBehavior));

        /// <summary>
        /// 设置wps统计数据
        /// </summary>
        public static void SubmitWpsBehaviorData(WPSSendEvent sendEvent, WpsSendKey sendKey, string sendValue)
        {
            if (!App.IsWPS||App.IsDebugMode)
            {
                return;
            }
            submitWpsData(new WpsSendData(sendEvent, sendKey, sendValue));
        }

        /// <summary>
        /// 设置wps统计数据
        /// </summary>
        public static void SubmitWpsBehaviorData(WpsSendData sendData)
        {
            if (!App.IsWPS || App.IsDebugMode)
            {
                return;
            }
            submitWpsData(sendData);
        }

        /// <summary>
        /// 设置wps统计数据
        /// </summary>
        public static void SubmitWpsBehaviorData(List<WpsSendData> sendDatas)
        {
            if (!App.IsWPS || App.IsDebugMode)
            {
                return;
            }
            submitWpsData(sendDatas);
        }

        /// <summary>
        /// 设置wps发送统计数据，会阻塞当前线程
        /// </summary>
        public static void SendWpsBehaviorData(WpsSendData sendData, int timeOut = 1000)
        {
            if (!App.IsWPS || App.IsDebugMode)
            {
                return;
            }
            sendSubmitWpsData(sendData, timeOut);
        }

        /// <summary>
        /// Not gated by IsWPS or debug mode; returns true unless the DLL's signer subject lacks the
        /// expected name or reading the certificate throws, and records a statistic in both false
        /// cases.
        /// </summary>
        public static bool SendWpsBehaviorUser()
        {
            try
            {
                var fileName = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zenvitor.CommUtilities.Native.dll");
                // CreateFromSignedFile reads the signing certificate of the file, so an unsigned
                // or missing file throws and takes the catch path.
                var cert = System.Security.Cryptography.X509Certificates.X509Certificate.CreateFromSignedFile(fileName);
                if (!cert.Subject.Contains("Zenvitor Ltd"))
                {
                    BehaviorStatistics.RealTimeSetDataNew("system_start_check_native_false", "1");
                    return false;
                }
            }
            catch (Exception ex)
            {
                log.Error(ex.Message);
                var dic = new Dictionary<string, string>();
                dic.Add("system_start_check_native_error_message", ex.Message);
                dic.Add("system_start_check_native_error_false", "1");
                BehaviorStatistics.RealTimeSetDataNew(dic);
                return false;
            }
           return true;
        }

        private static void submitWpsData(List<WpsSendData> sendDatas)
        {
            // One handle is made per distinct SendEvent and holds every value of that event; e.g.
            // items with events A, A, B produce two posts, A carrying two values and B one.
            var sendEvents = sendDatas.Select(o => o.SendEvent).Distinct().ToList();
            sendEvents.ForEach(o =>
            {
                var handle = Zenvitor.WPS.WpsReport.CreateEvent();
                sendDatas.Where(p=>p.SendEvent==o).ToList().ForEach(k=> {
                    Zenvitor.WPS.WpsReport.InsertValue(handle, k.SendKey.ToString(), k.SendValue);
                });
                // The post result is not checked, and the handle is destroyed right after.
                var result = Zenvitor.WPS.WpsReport.PostCommonEvent(o.ToString(), handle);
                Zenvitor.WPS.WpsReport.DestroyEvent(handle);
            });
            
        }

        private static void submitWpsData(WpsSendData sendDatas)
        {
            var handle = Zenvitor.WPS.WpsReport.CreateEvent();
            // A single key and value go into the handle before it is posted.
            Zenvitor.WPS.WpsReport.InsertValue(handle, sendDatas.SendKey.ToString(), sendDatas.SendValue);
            var result = Zenvitor.WPS.WpsReport.PostCommonEvent(sendDatas.SendEvent.ToString(), handle);
            Zenvitor.WPS.WpsReport.DestroyEvent(handle);
        }

        private static void sendSubmitWpsData(WpsSendData sendDatas, int timeOut)
        {
            var handle = Zenvitor.WPS.WpsReport.CreateEvent();
            Zenvitor.WPS.WpsReport.InsertValue(handle, sendDatas.SendKey.ToString(), sendDatas.SendValue);
            // Unlike the Submit paths, this sends with the caller's timeout, 1000 by default.
            var result = Zenvitor.WPS.WpsReport.SendCommonEvent(sendDatas.SendEvent.ToString(), handle, timeOut);
            Zenvitor.WPS.WpsReport.DestroyEvent(handle);
        }
    }

    public class WpsSendData
    {


        /// <summary>
        /// The parameterless constructor allows object initializers; its properties keep their
        /// default values until set.
        /// </summary>
        public WpsSendData()
        {

        }
        public WpsSendData(WPSSendEvent sendEvent, WpsSendKey sendKey, string sendValue)
        {
            SendEvent = sendEvent;
            SendKey = sendKey;
            SendValue = sendValue;
        }
        /// <summary>
        /// 事件类型
        /// </summary>
        public WPSSendEvent SendEvent { get; set; }
        /// <summary>
        /// 属性Key
        /// </summary>
        public WpsSendKey SendKey { get; set; }
        /// <summary>
        /// 属性Value
        /// </summary>
        public string SendValue { get; set; }
    }
}
