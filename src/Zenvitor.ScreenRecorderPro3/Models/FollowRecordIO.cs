using log4net;
using System;
using System.Drawing;
using System.IO;
using System.Web;
using System.Xml.Linq;
using Zenvitor.Utils.Record;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// Stores one follow record in FollowRecords.xml under the user app data folder.
    /// </summary>
    static class FollowRecordIO
    {
        static readonly string followRecFilePath = Path.Combine(AppSettings.UserAppDataDir, "FollowRecords.xml");

        static ILog log = LogManager.GetLogger(typeof(FollowRecordIO));

        #region 对外暴露函数

        /// <summary>
        /// 保存当前跟随录制信息到配置文件
        /// </summary>
        public static void SaveToXml(FollowRecord frec)
        {
            try
            {
                InterSaveToXml(frec);
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error while saving tasks, {0}.", e.Message);
            }
        }

        /// <summary>
        /// 从配置文件读取跟随录制信息
        /// </summary>
        /// <returns>跟随录制的配置信息</returns>
        public static FollowRecord ReadFormXml()
        {
            if (File.Exists(followRecFilePath))
            {
                try
                {
                    return InterReadFormXml();
                }
                catch (Exception e)
                {
                    log.ErrorFormat("Error while loading tasks, {0}.", e.Message);
                }
            }

            return null;
        }

        #endregion

        #region 内部实现

        private static void InterSaveToXml(FollowRecord frec)
        {
            if (frec == null)
            {
                return;
            }

            var xml = new XElement("Follow");
            // Text values are HTML-encoded here and decoded on read; enums are saved as ints and
            // Region as "left,top,width,height", e.g. "10,20,640,480".
            var frecXml = new XElement("Rec",
                    new XAttribute("ProcessFilePath", HttpUtility.HtmlEncode(frec.ProcessFilePath)),
                    new XAttribute("RegionMode", (int)frec.RegionMode),
                    new XAttribute("Region", string.Format("{0},{1},{2},{3}", frec.Region.Left, frec.Region.Top, frec.Region.Width, frec.Region.Height)),
                    new XAttribute("AudioInput", (int)frec.AudioInput),
                    new XAttribute("Webcam", HttpUtility.HtmlEncode(frec.Webcam)),
                    new XAttribute("ChosenScreen", HttpUtility.HtmlEncode(frec.ChosenScreen ?? ""))
            );

            xml.Add(frecXml);

            //create doc
            XDocument xDoc = new XDocument(new XDeclaration("1.0", "utf-8", "yes"));
            xDoc.Add(xml);
            xDoc.Save(followRecFilePath);
        }

        /// <summary>
        /// Returns the first valid Rec element; entries with no path or a path to a missing file
        /// are skipped.
        /// </summary>
        private static FollowRecord InterReadFormXml()
        {
            var xmlAll = XElement.Load(followRecFilePath).Elements();
            foreach (var frec in xmlAll)
            {
                string processFilePath = frec.Attribute("ProcessFilePath")?.Value;
                if (string.IsNullOrEmpty(processFilePath))
                {
                    log.Warn("FollowRec doesn't have a name, consider invalid.");
                    continue;
                }
                processFilePath = HttpUtility.HtmlDecode(processFilePath);

                if (!File.Exists(processFilePath))
                {
                    log.WarnFormat("FollowRec file path not exist, consider invalid: {0}.", processFilePath);
                    continue;
                }

                var loadedFrec = new FollowRecord() { ProcessFilePath = processFilePath };
                // A missing or bad RegionMode falls back to OnlySound, and AudioInput falls back
                // to None.
                loadedFrec.RegionMode = (RecordModel.SupportedRegionMode)StringToInt(frec.Attribute("RegionMode")?.Value, (int)(RecordModel.SupportedRegionMode.OnlySound));
                loadedFrec.AudioInput = (enumAudioInput)StringToInt(frec.Attribute("AudioInput")?.Value, (int)enumAudioInput.None);
                loadedFrec.ChosenScreen = HttpUtility.HtmlDecode(frec.Attribute("ChosenScreen")?.Value ?? "");
                loadedFrec.Webcam = HttpUtility.HtmlDecode(frec.Attribute("Webcam")?.Value ?? "");
                // Region is read only for Custom mode, since only that mode uses it when
                // recording.
                if (loadedFrec.RegionMode == RecordModel.SupportedRegionMode.Custom)
                {
                    var regionValue = frec.Attribute("Region")?.Value ?? "";
                    var regionStrs = regionValue.Trim().Split(',');
                    // Missing parts fall back to 0,0,100,100; extra parts after the fourth are
                    // ignored.
                    if (regionStrs.Length >= 4)
                    {
                        loadedFrec.Region = new Rectangle(StringToInt(regionStrs[0], 0), StringToInt(regionStrs[1], 0), StringToInt(regionStrs[2], 100), StringToInt(regionStrs[3], 100));
                    }
                    else
                    {
                        log.WarnFormat("Task {0} doesn't have a valid region, using a default.", processFilePath);
                        loadedFrec.Region = new Rectangle(0, 0, 100, 100);
                    }
                }

                return loadedFrec;
            }

            return null;
        }

        private static int StringToInt(string str, int defaultValue)
        {
            int outputValue = 0;
            if (string.IsNullOrEmpty(str) || !int.TryParse(str, out outputValue))
            {
                return defaultValue;
            }

            return outputValue;
        }

        #endregion
    }
}
