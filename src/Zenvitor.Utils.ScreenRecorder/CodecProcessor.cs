/*
 * Keeps a per-format preferred codec map in memory and mirrors it to the single string setting
 * RecorderConfig.RecAccessibleModeCodec. LoadCodecConfigs must run first, because until then reads
 * return "" and writes are ignored. Each real change rewrites the whole setting as "format:codec"
 * pairs joined by ';'.
 */
using log4net;
using Zenvitor.Utils.Record;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Zenvitor.Utils.ScreenRecorder
{
    public static class CodecProcessor
    {
        private static ILog log = LogManager.GetLogger(typeof(CodecProcessor));
        /// <summary>
        /// Null until LoadCodecConfigs replaces it with a freshly parsed dictionary.
        /// </summary>
        private static Dictionary<string, string> preferredCodecs = null;

        private static object mutexObj = new object();

        public static string GetPreferredCodec(string format)
        {
            lock (mutexObj)
            {
                return preferredCodecs != null && preferredCodecs.ContainsKey(format) ?
                    preferredCodecs[format] : "";
            }
        }

        public static void SetPreferredCodec(string format, string codec)
        {
            if (preferredCodecs == null || string.IsNullOrEmpty(format))
            {
                return;
            }

            lock (mutexObj)
            {
                if (preferredCodecs.ContainsKey(format))
                {
                    // An unchanged value returns early, so the setting is not rewritten.
                    if (preferredCodecs[format] == codec)
                        return;
                    preferredCodecs[format] = codec;
                }
                else
                {
                    preferredCodecs.Add(format, codec);
                }
                SaveCodecConfigs();
            }
        }

        public static void LoadCodecConfigs()
        {
            Dictionary<string, string> cfgs = new Dictionary<string, string>();
            try
            {
                string[] strs = RecorderConfig.RecAccessibleModeCodec.Split(';');
                foreach (string s in strs)
                {
                    int idx = s.IndexOf(':');
                    // Requires a non-empty key and value, so "mp4:" and ":h264" are skipped. Only
                    // the first ':' splits, so "a:b:c" gives key "a" and value "b:c".
                    if (idx > 0 && idx < s.Length - 1)
                    {
                        // A repeated format makes Add throw. The catch below logs it, and entries
                        // parsed before the repeat are kept.
                        cfgs.Add(s.Substring(0, idx), s.Substring(idx + 1));
                    }
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in parse codec config, {0}, {1}.", RecorderConfig.RecAccessibleModeCodec, ex.Message);
            }

            lock (mutexObj)
            {
                // The whole map is swapped in one assignment under the lock, so readers see either
                // the old map or the complete new one.
                preferredCodecs = cfgs;
            }
        }

        public static void SaveCodecConfigs()
        {
            StringBuilder sb = new StringBuilder();
            foreach (var kvp in preferredCodecs)
            {
                // For example, {avi: xvid, mp4: h264} becomes "avi:xvid;mp4:h264;", and the
                // trailing ';' is trimmed below.
                sb.Append(String.Format("{0}:{1};", kvp.Key, kvp.Value));
            }
            RecorderConfig.RecAccessibleModeCodec = sb.ToString().TrimEnd(';');
        }
    }
}
