/*
 * Reports video-toolbox usage events (import, button clicks, export) to analytics. The import and
 * button methods send to BehaviorStatistics when neither App.IsWPS nor App.IsDebugMode is set. All
 * three methods send a WPS payload only when IsWPS is true and IsDebugMode is false, so with
 * IsDebugMode set nothing is reported. A WPS payload is a list of WpsSendData that starts with the
 * common fields from CommonWpsSendDatas and continues with event-specific key/value pairs. It is
 * handed to WpsBehavior.SubmitWpsBehaviorData in one call.
 */
using System;
using System.Collections.Generic;

namespace Zenvitor.LightEditorPro
{
    public static class WpsBehaviorHelper
    {
        /// <summary>
        /// 视频工具箱-选择-导入视频提交
        /// </summary>
        public static void VideotoolsInput(string format, string size, string time, string filename = "")
        {
            if (!App.IsWPS && !App.IsDebugMode)
            {
                BehaviorStatistics.VideotoolsInput(format,size,time,filename);
                return;
            }
        
            // With IsWPS false and IsDebugMode true, the first check is passed over and the method
            // returns here, so that case reports nothing.
            if (!App.IsWPS || App.IsDebugMode)
                return;
            // The common fields go first, then the event fields. filename is sent as an empty
            // string when the caller omits it.
            List<WpsSendData> datas = CommonWpsSendDatas(WPSSendEvent.videotools_input);
            datas.AddRange(new List<WpsSendData>()
            {
                new WpsSendData(WPSSendEvent.videotools_input,WpsSendKey.format,format),
                new WpsSendData(WPSSendEvent.videotools_input,WpsSendKey.size,size),
                new WpsSendData(WPSSendEvent.videotools_input,WpsSendKey.filename,filename),
                new WpsSendData(WPSSendEvent.videotools_input,WpsSendKey.time,time),
            });
            WpsBehavior.SubmitWpsBehaviorData(datas);
        }

        /// <summary>
        /// 视频工具箱-按钮点击提交
        /// </summary>
        public static void VideotoolsPageButton(string action, string page, string button = "")
        {
            if (!App.IsWPS && !App.IsDebugMode)
            {
                BehaviorStatistics.VideotoolsPageButton(action,page,button);
                return;
            }
            
            if (!App.IsWPS || App.IsDebugMode)
                return;
            // The event id depends on which toolbox tool App.CSource names. A source not listed
            // leaves None, and then the click is not reported to WPS at all.
            WPSSendEvent index = WPSSendEvent.None;
            switch (App.CSource)
            {
                case "pc_videotools_2gif":
                    index = WPSSendEvent.videotools_2gif_action;
                    break;
                case "pc_videotools_merge":
                    index = WPSSendEvent.videotools_merge_action;
                    break;
                case "pc_videotools_cut":
                    index = WPSSendEvent.videotools_cut_action;
                    break;
                case "pc_videotools_croprotate":
                    index = WPSSendEvent.videotools_croprotate_action;
                    break;
                case "pc_videotools_watermark":
                    index = WPSSendEvent.videotools_watermark_action;
                    break;
            }
            if (index == WPSSendEvent.None)
                return;
            List<WpsSendData> datas = CommonWpsSendDatas(index);
            datas.AddRange(new List<WpsSendData>()
            {
                new WpsSendData(index,WpsSendKey.action,action),
                new WpsSendData(index,WpsSendKey.page,page),
                new WpsSendData(index,WpsSendKey.button,button),
            });
            WpsBehavior.SubmitWpsBehaviorData(datas);
        }

        /// <summary>
        /// 视频工具箱-导出提交
        /// </summary>
        public static void VideotoolsExport(string format, string size, string time, string speed = "1", string input_sum = "1", string output_sum = "1", string exportStr = "")
        {
            // Unlike the other two methods, this has no BehaviorStatistics branch, so exports
            // outside WPS are not reported here.
            if (!App.IsWPS || App.IsDebugMode)
                return;
            List<WpsSendData> datas = CommonWpsSendDatas(WPSSendEvent.videotools_export);
            datas.AddRange(new List<WpsSendData>()
            {
                new WpsSendData(WPSSendEvent.videotools_export,WpsSendKey.format,format),
                new WpsSendData(WPSSendEvent.videotools_export,WpsSendKey.size,size),
                new WpsSendData(WPSSendEvent.videotools_export,WpsSendKey.time,time),
                new WpsSendData(WPSSendEvent.videotools_export,WpsSendKey.speed,speed),
                new WpsSendData(WPSSendEvent.videotools_export,WpsSendKey.input_sum,input_sum),
                new WpsSendData(WPSSendEvent.videotools_export,WpsSendKey.output_sum,output_sum),
            });
            // exportStr is added under a tool-specific key chosen from App.CSource; for example,
            // pc_videotools_cut gives if_cut, and pc_videotools_croprotate gives if_cutrotate. For
            // a source not listed, the export is still sent, just without this extra field.
            switch (App.CSource)
            {
                case "pc_videotools_2gif":
                    datas.Add(new WpsSendData(WPSSendEvent.videotools_export, WpsSendKey.if_2gif, exportStr));
                    break;
                case "pc_videotools_merge":
                    datas.Add(new WpsSendData(WPSSendEvent.videotools_export, WpsSendKey.if_merge, exportStr));
                    break;
                case "pc_videotools_cut":
                    datas.Add(new WpsSendData(WPSSendEvent.videotools_export, WpsSendKey.if_cut, exportStr));
                    break;
                case "pc_videotools_croprotate":
                    datas.Add(new WpsSendData(WPSSendEvent.videotools_export, WpsSendKey.if_cutrotate, exportStr));
                    break;
                case "pc_videotools_watermark":
                    datas.Add(new WpsSendData(WPSSendEvent.videotools_export, WpsSendKey.if_watermark, exportStr));
                    break;
            }
            WpsBehavior.SubmitWpsBehaviorData(datas);
        }

        //视频工具箱提交数据
        static List<WpsSendData> CommonWpsSendDatas(WPSSendEvent wPSSendEvent)
        {
            // Builds the four fields every WPS toolbox event starts with: src from App.Component,
            // an empty role, func from App.Action and plugin_version from App.Version, each tagged
            // with the given event.
            return new List<WpsSendData>()
            {
                new WpsSendData(wPSSendEvent, WpsSendKey.src, App.Component),
                new WpsSendData(wPSSendEvent, WpsSendKey.role, ""),
                new WpsSendData(wPSSendEvent, WpsSendKey.func, App.Action),
                new WpsSendData(wPSSendEvent,WpsSendKey.plugin_version,App.Version),
            };
        }
    }
}
