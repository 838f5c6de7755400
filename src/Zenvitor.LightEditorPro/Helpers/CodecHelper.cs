/*
 * Holds, in memory, a preferred codec for each format string, with every read and write of the map
 * taken under one lock. GetPreferredCodec answers "" for a format never set, SetPreferredCodec
 * ignores an empty format or codec and stops early when the same codec is already stored, and
 * Reset empties the map.
 */
using Zenvitor.CommUtilities.Native;
using log4net;
using System.Collections.Generic;
using System.Text;

namespace Zenvitor.LightEditorPro.Helpers
{
    public static class CodecHelper
    {
        private static ILog log = LogManager.GetLogger(typeof(CodecHelper));

        /// <summary>
        /// Keys use the default string comparer, so "MP4" and "mp4" are separate formats.
        /// </summary>
        private static Dictionary<string, string> preferredCodecs = new Dictionary<string, string>();
        private static object mutexObj = new object();

        public static string GetPreferredCodec(string format)
        {
            lock (mutexObj)
            {
                // An absent format gives "" rather than null; a null format makes ContainsKey
                // throw ArgumentNullException.
                return ((preferredCodecs != null) && preferredCodecs.ContainsKey(format))
                    ? preferredCodecs[format] : "";
            }
        }

        public static void SetPreferredCodec(string format, string codec)
        {
            if (preferredCodecs == null || string.IsNullOrEmpty(format))
            {
                return;
            }
            // Only the empty string is turned away here; a null codec passes this check.
            if (codec == "")
            {
                return;
            }
            lock (mutexObj)
            {
                if (preferredCodecs.ContainsKey(format))
                {
                    if (preferredCodecs[format] == codec)
                    {
                        return;
                    }
                    else
                    {
                        preferredCodecs[format] = codec;
                    }
                }
                else
                {
                    preferredCodecs.Add(format, codec);
                }
                // Reached only after a real add or change, and still inside the lock, so no other
                // locked call can alter the map while it is enumerated.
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

        private static void SaveCodecConfigs()
        {
            var sbContent = new StringBuilder();
            foreach (var kvp in preferredCodecs)
            {
                sbContent.Append(string.Format("{0}:{1};", kvp.Key, kvp.Value));
            }
        }
    }
}
