/*
 * Keeps a per-format video codec choice in memory and mirrors it into one settings string.
 * LoadCodecConfigs merges the string into the map, and SetPreferredCodec accepts only a codec that
 * the recording library lists for the format and then rewrites the string. All map access goes
 * through one lock.
 */
using System;
using System.Collections.Generic;
using System.Text;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    public static class CodecHelper
    {
        private static ILog log = LogManager.GetLogger(typeof(CodecHelper)); // log
        private static Dictionary<string, string> preferredCodecs = new Dictionary<string, string>(); // preferred codecs
        private static object mutexObj = new object(); // mutex
        public static string GetPreferredCodec(string format)
        {
            lock (mutexObj)
            {
                return (preferredCodecs != null && preferredCodecs.ContainsKey(format))
                    ? preferredCodecs[format]
                    : "";
            }
        }

        public static void SetPreferredCodec(string format, string codec)
        {
            if (preferredCodecs == null || string.IsNullOrEmpty(format))
                return;

            // Yields the library's own spelling of the codec, or an empty string when the format
            // does not list it: "H264" becomes "h264" if the list holds "h264".
            codec = CheckVideoCodecValid(format, codec);

            if (codec == "")
                return;

            lock (mutexObj)
            {
                if (preferredCodecs.ContainsKey(format))
                {
                    // An unchanged choice returns early, so the settings string is not rewritten.
                    if (preferredCodecs[format] == codec)
                        return;

                    preferredCodecs[format] = codec;
                }
                else
                {
                    preferredCodecs.Add(format, codec);
                }

                // Stays inside the lock because it enumerates the map.
                SaveCodecConfigs();
            }
        }

        public static void Reset()
        {
            lock (mutexObj)
            {
                preferredCodecs.Clear();
            }
        }

        public static void LoadCodecConfigs()
        {
            Dictionary<string, string> configs = new Dictionary<string, string>();
            try
            {
                var configStrs = AppSettings.OutputVideoCodecs.Split(';');
                foreach (var strInfo in configStrs)
                {
                    // Splits at the first colon: "mp4:h264" gives key "mp4" and value "h264", and
                    // "a:b:c" keeps "b:c" as the value. Entries with no colon, an empty key or an
                    // empty value are skipped.
                    var index = strInfo.IndexOf(':');
                    if (index > 0 && index < strInfo.Length - 1)
                    {
                        // A repeated format makes Add throw; the catch logs it and the entries
                        // parsed before it are still merged. Codecs are not checked against the
                        // library list here.
                        configs.Add(strInfo.Substring(0, index), strInfo.Substring(index + 1));
                    }
                }
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error in parse codec config, {0}, {1}.", AppSettings.OutputVideoCodecs, e.Message);
            }

            lock (mutexObj)
            {
                // Merges rather than replaces: formats held in memory but absent from the string
                // keep their codec.
                foreach (var info in configs)
                {
                    if (preferredCodecs.ContainsKey(info.Key))
                    {
                        preferredCodecs[info.Key] = info.Value;
                    }
                    else
                    {
                        preferredCodecs.Add(info.Key, info.Value);
                    }

                }
            }
        }

        private static void SaveCodecConfigs()
        {
            StringBuilder sb = new StringBuilder();
            foreach (var info in preferredCodecs)
            {
                sb.Append(string.Format("{0}:{1};", info.Key, info.Value));
            }

            // Writes "key:value" entries joined by ';', the form LoadCodecConfigs parses, e.g.
            // "mp4:h264;avi:xvid".
            AppSettings.OutputVideoCodecs = sb.ToString().TrimEnd(';');
        }

        private static string CheckVideoCodecValid(string format, string codec)
        {
            if (string.IsNullOrEmpty(format) || string.IsNullOrEmpty(codec))
                return "";

            var codecs = Zenvitor.Utils.Record.RecVideo.GetVideoCodecs(format.ToLower());
            if (codecs != null)
            {
                foreach (var c in codecs)
                {
                    if (c.ToLower() == codec.ToLower())
                        return c;
                }
            }

            return "";
        }
    }
}
