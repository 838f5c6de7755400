/*
 * Builds the static lists of output formats and their presets, where a preset is a size for video
 * or a quality level for audio. The static constructor runs once, before the class is first used.
 * It loads the compression formats from an embedded XML resource, copies their extensions into
 * CompressExtensions, and then builds the conversion list from a second XML resource plus
 * generated audio entries. Every collection is public and can be replaced, so a change to one is
 * seen by every later reader.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Xml;

namespace Zenvitor.LightEditorPro.Models
{
    public static class ConvertFormatOperate
    {
        /// <summary>
        /// Holds the Extension of each compression format in XML order; because it is copied with
        /// ToList, later edits to CompressFormatResolutionSettings do not update it.
        /// </summary>
        public static List<string> CompressExtensions { get; set; } = new List<string>();

        /// <summary>
        /// Replaced in the static constructor by the result of GetFormats: the Formats.xml entries
        /// (Type 0) first, then one Type 1 entry for each OutAudioFormats item.
        /// </summary>
        public static ObservableCollection<FormatResolutionSetting> FormatResolutionSettings { get; set; } =
            new ObservableCollection<FormatResolutionSetting>();

        /// <summary>
        /// The empty initial collection is discarded when the static constructor assigns the result
        /// of GetCompressFormats.
        /// </summary>
        public static ObservableCollection<FormatResolutionSetting> CompressFormatResolutionSettings =
            new ObservableCollection<FormatResolutionSetting>();

        public static List<string> CompressResolutions = new List<string>()
            {"240x160", "320x240", "480x320", "640x480", "720x480", "768x567", "750x1334", "1280x720", "1920x1080", "2704x1520","3840x2160","4096x2160" };

        public static List<string> ImportFormats = new List<string>()
            {".mp4", ".avi", ".mov", ".mpeg", ".wmv", ".3gp", ".asf", ".mpg",".ts",".mts",".mkv", ".webm", ".flv", ".m4v", ".xvid", ".dv", ".vob", ".ogv", ".divx", ".mxf", ".trp", ".swf", ".rmvb",".m2ts" };

        /// <summary>
        /// GetFormats turns each extension into an audio output format, and OperateHelper appends
        /// these extensions to the accepted inputs for video conversion.
        /// </summary>
        public static List<string> OutAudioFormats = new List<string>() { ".mp3", ".mp2", ".wma", ".m4r", ".m4a", ".ac3", ".dts", ".aac", ".ogg", ".wav", ".flac", ".aiff", ".ra" };

        /// <summary>
        /// Order matters because CompressExtensions is derived from the loaded compression list. A
        /// parse error in either resource surfaces as a TypeInitializationException on first use of
        /// the class.
        /// </summary>
        static ConvertFormatOperate()
        {
            CompressFormatResolutionSettings = GetCompressFormats();
            CompressExtensions =
                CompressFormatResolutionSettings.ToList().Select(o => o.Extension).ToList();
            FormatResolutionSettings = GetFormats();
        }


        //获取支持格式及分辨率
        public static ObservableCollection<FormatResolutionSetting> GetFormats()
        {
            var OriginalFormatResolutionSettings = new ObservableCollection<FormatResolutionSetting>();
            // If info is null, the XML step is skipped and the result holds only the generated
            // audio entries.
            var info = System.Windows.Application.GetResourceStream(new Uri("pack://application:,,,/Zenvitor.LightEditorPro;component/Resources/Data/Formats.xml",UriKind.RelativeOrAbsolute));

            if (info != null)
            {
                using (var sr = new System.IO.StreamReader(info.Stream))
                {
                    // Comments and whitespace are ignored so that ChildNodes of a Format element
                    // holds only the elements whose attributes the inner loop reads.
                    using (var xmlReader = XmlReader.Create(sr, new XmlReaderSettings() {IgnoreComments = true, IgnoreWhitespace = true}))
                    {
                        var xmlDoc = new XmlDocument();
                        xmlDoc.Load(xmlReader);
                        // Each Format element becomes one video format, and its child elements
                        // become its presets in document order.
                        var nodelist = xmlDoc.SelectNodes("/Formats/Format");
                        if (nodelist != null)
                            foreach (XmlNode node in nodelist)
                            {
                                var formatResolutionSetting = new FormatResolutionSetting();
                                formatResolutionSetting.Type = 0;
                                formatResolutionSetting.Format = node.Attributes["Name"].Value ?? "";
                                formatResolutionSetting.Extension = node.Attributes["Extension"].Value ?? "";
                                foreach (XmlNode nd in node.ChildNodes)
                                {
                                    // Each child element supplies DisplayName, Width and Hight
                                    // attributes, and the sizes must be integer text, for example
                                    // Width "1280" and Hight "720".
                                    var resolutionSetting = new ResolutionSetting(nd.Attributes["DisplayName"].Value,
                                        nd.Attributes["Width"].Value, nd.Attributes["Hight"].Value);
                                    formatResolutionSetting.ResolutionSettings.Add(resolutionSetting);
                                }

                                OriginalFormatResolutionSettings.Add(formatResolutionSetting);
                            }
                    }

                }
            }

            // Each key is a quality level and each value a bit rate in Kbps, so every audio format
            // gets three presets: level 0 at 320, level 1 at 256 and level 2 at 128.
            var qulitys = new Dictionary<int, int>() { { 0, 320 }, { 1, 256 }, { 2, 128 } };
            OutAudioFormats.ToList().ForEach(o =>
            {
                var formatResolutionSetting = new FormatResolutionSetting();
                formatResolutionSetting.Type = 1;
                // For example, ".mp3" gives Format "MP3" and Extension "mp3", so audio extensions
                // have no leading dot.
                formatResolutionSetting.Format = o.Replace(".",   "").Trim().ToUpper();
                formatResolutionSetting.Extension = o.Replace(".","").Trim().ToLower();
                foreach (var kv in qulitys)
                {
                    var resolutionSetting = new ResolutionSetting(kv.Key, kv.Value);
                    formatResolutionSetting.ResolutionSettings.Add(resolutionSetting);
                }

                OriginalFormatResolutionSettings.Add(formatResolutionSetting);
            });
            return OriginalFormatResolutionSettings;
        }

        /// <summary>
        /// Uses the same reading steps as GetFormats, but reads CompressFormats.xml and adds no
        /// audio entries; Type keeps its default of 0.
        /// </summary>
        public static ObservableCollection<FormatResolutionSetting> GetCompressFormats()
        {
            var OriginalFormatResolutionSettings = new ObservableCollection<FormatResolutionSetting>();
            var info = System.Windows.Application.GetResourceStream(new Uri("pack://application:,,,/Zenvitor.LightEditorPro;component/Resources/Data/CompressFormats.xml", UriKind.RelativeOrAbsolute));

            if (info != null)
            {
                using (var sr = new System.IO.StreamReader(info.Stream))
                {
                    using (var xmlReader = XmlReader.Create(sr, new XmlReaderSettings() { IgnoreComments = true, IgnoreWhitespace = true }))
                    {
                        var xmlDoc = new XmlDocument();
                        xmlDoc.Load(xmlReader);
                        var nodelist = xmlDoc.SelectNodes("/Formats/Format");
                        if (nodelist != null)
                            foreach (XmlNode node in nodelist)
                            {
                                var formatResolutionSetting = new FormatResolutionSetting();
                                formatResolutionSetting.Format = node.Attributes["Name"].Value ?? "";
                                formatResolutionSetting.Extension = node.Attributes["Extension"].Value ?? "";
                                foreach (XmlNode nd in node.ChildNodes)
                                {
                                    // Only Width and Hight are read here, so every compression
                                    // preset has an empty DisplayName.
                                    var resolutionSetting = new ResolutionSetting( 
                                        nd.Attributes["Width"].Value, nd.Attributes["Hight"].Value);
                                    formatResolutionSetting.ResolutionSettings.Add(resolutionSetting);
                                }
                                OriginalFormatResolutionSettings.Add(formatResolutionSetting);
                            }
                    }

                }
            }
            return OriginalFormatResolutionSettings;
        }
    }
}
