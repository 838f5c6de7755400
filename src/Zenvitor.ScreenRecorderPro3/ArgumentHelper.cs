/*
 * Parses the program's start arguments and host-supplied JSON option sets, and applies the
 * recognised recording options to AppSettings. ParseStartArguments sorts each start argument into
 * a StartArguments. An argument containing "=" goes through GetArgsFromStr, whose base64 "args"
 * value ends in ParseJsonArgs, as does the "V.Args" JSON handed to ParseHandshakedArgs.
 * ParseJsonArgs replaces two shared static dictionaries: keys in the fixed-name list go to
 * fixedArgs and are pushed into AppSettings by ArgToSetting, and all other keys are kept in
 * extArgs for GetExtArgValue and ExtArgs. UsingCmdArg later reports which settings came from the
 * latest option set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using static Zenvitor.CommUtilities.Utils;
using Zenvitor.ScreenRecorderPro3.Helpers;
using log4net;
using Newtonsoft.Json.Linq;

namespace Zenvitor.ScreenRecorderPro3
{
    public static class ArgumentHelper
    {
        private static ILog log = log4net.LogManager.GetLogger(typeof(ArgumentHelper));
        /// <summary>
        /// Lower-case names of the options that map to settings; the static constructor fills it
        /// once and IsFixArg reads it.
        /// </summary>
        private static List<string> fixedArgNames = new List<string>();
        /// <summary>
        /// Options outside the fixed list, keyed with their original casing, so lookups through
        /// GetExtArgValue are case-sensitive.
        /// </summary>
        private static Dictionary<string,string> extArgs = new Dictionary<string, string>();
        /// <summary>
        /// Fixed options from the latest JSON set, keyed in lower case; ParseJsonArgs clears both
        /// dictionaries at the start of every call.
        /// </summary>
        private static Dictionary<string, string> fixedArgs = new Dictionary<string, string>();
        /// <summary>
        /// Returns a new dictionary, so callers cannot alter the stored options through it.
        /// </summary>
        public static System.Collections.Generic.Dictionary<string, string> ExtArgs { get => new Dictionary<string, string>(extArgs); }
        static ArgumentHelper()
        {
            var fixedargs = new[]
            {
                "vformat", "vbitrate", "vfps", "vcodec", "aquality",
                "recmode", "recmouse", "reccountdown", "rectype", "recaudioinput", "recauto", "recrectangle",
                "savemode", "saveurl", "uishowads", "uishowhelp", "dellocalfile",
                "recmouseclick", "recmousespot", "uishowuploadcompleted", "uishowuploadfailed",
                "screenshotsavemode", "screenshotsaveurl", "screenshotdellocalfile", "completeaction","uishowaccount","uishow"
            };
            fixedArgNames.AddRange(fixedargs);
        }

        /// <summary>The argument the program restarts itself with (App.OnExit).</summary>
        public const string RestartArgument = "/restart";

        /// <summary>
        /// The program's start arguments: "StartPage,&lt;pid&gt;" from the start page, "/autoStart"
        /// from Windows, "/restart" after a restart, and "parent=..&amp;lang=..&amp;args=&lt;base64
        /// json&gt;" from a host program (whose args are applied through GetArgsFromStr).
        /// </summary>
        public static StartArguments ParseStartArguments(string[] args)
        {
            var result = new StartArguments();
            // A null array is treated as empty, and empty entries are skipped.
            foreach (var arg in args ?? new string[0])
            {
                if (string.IsNullOrEmpty(arg))
                    continue;
                if (arg.StartsWith("StartPage,"))
                {
                    int pid;
                    // A non-numeric pid after "StartPage," leaves StartPageProcessID at 0.
                    if (int.TryParse(arg.Substring("StartPage,".Length), out pid))
                        result.StartPageProcessID = pid;
                }
                else if (string.Equals(arg, "/autoStart", StringComparison.OrdinalIgnoreCase))
                {
                    result.StartedWithWindows = true;
                }
                else if (arg == RestartArgument)
                {
                    result.IsRestart = true;
                }
                else if (arg.Contains("="))
                {
                    GetArgsFromStr(arg, out string parent, out string lang, out string channel, out string handle);
                    // The first argument carrying a language wins. Parent, Channel and Handle take
                    // the values from the last "="-argument, even when those values are empty.
                    if (string.IsNullOrEmpty(result.Language))
                        result.Language = lang;
                    result.Parent = parent;
                    result.Channel = channel;
                    result.Handle = handle;
                }
            }
            return result;
        }


        public static bool IsFixArg(string arg)
        {
            // The name is lower-cased first, so "VFps" matches "vfps".
            return fixedArgNames.Contains(arg.ToLower());
        }

        public static void GetArgsFromStr(string input, out string parent, out string lang, out string channel, out string handle)
        {
            parent = lang = channel = handle =  "";
            if (string.IsNullOrEmpty(input))
                return;
            string args = "";
            foreach (var pair in input.Split('&'))
            {
                // Testing the output first keeps the first non-empty value of a repeated key:
                // "lang=&lang=de&lang=fr" gives "de". Each offset passed to GetValue is the length
                // of its key prefix, e.g. 7 for "parent=". Pairs with any other key are ignored.
                if (pair.StartsWith("parent=") && string.IsNullOrEmpty(parent))
                    parent = GetValue(pair, 7);
                else if (pair.StartsWith("lang=") && string.IsNullOrEmpty(lang))
                    lang = GetValue(pair, 5);
                else if (pair.StartsWith("channel=") && string.IsNullOrEmpty(channel))
                    channel = GetValue(pair, 8);
                else if (pair.StartsWith("handle=") && string.IsNullOrEmpty(handle))
                    handle = GetValue(pair, 7);
                else if (pair.StartsWith("args=") && string.IsNullOrEmpty(args))
                    args = GetValue(pair, 5);
            }

            if (!string.IsNullOrEmpty(args))
            {
                // The args value is base64 text holding a JSON object. An empty decode result
                // leaves the current options untouched, while a parsed object replaces them
                // through ParseJsonArgs; parse exceptions propagate to the caller.
                var jsonStr = Base64.Decode(args,false);
                if (!string.IsNullOrEmpty(jsonStr))
                {
                    var jobj = JObject.Parse(jsonStr);
                    if(jobj != null)
                        ParseJsonArgs(jobj);
                }
            }
        }
        /// <summary>
        /// Maps an AppSettings name to its fixed option and reports whether the latest option set
        /// contained that option, even if ArgToSetting rejected its value as out of range. Settings
        /// without a case here return false.
        /// </summary>
        public static bool UsingCmdArg(string cfgName)
        {
            switch (cfgName)
            {
                case "OutputVideoFileFormat":
                    return fixedArgs.ContainsKey("vformat");
                case "RecVideoBitrate":
                    return fixedArgs.ContainsKey("vbitrate");
                case "RecVideoFrameRate":
                    return fixedArgs.ContainsKey("vfps");
                case "OutputVideoCodecs":
                    return fixedArgs.ContainsKey("vcodec");
                case "RecAudioQuality":
                    return fixedArgs.ContainsKey("aquality");
                case "RecPriority":
                    return fixedArgs.ContainsKey("recmode");
                case "RecIncludeMouse":
                    return fixedArgs.ContainsKey("recmouse");
                case "RecShowCountdown":
                    return fixedArgs.ContainsKey("reccountdown");
                case "RecAudioInput":
                    return fixedArgs.ContainsKey("recaudioinput");
                case "RecAnimateClickEnabled":
                    return fixedArgs.ContainsKey("recmouseclick");
                case "RecHotspotEnabled":
                    return fixedArgs.ContainsKey("recmousespot");
                default:
                    return false;
            }
        }
        public static string GetExtArgValue(string key)
        {
            // Returns "" both for a missing key and for a null or empty key.
            if(string.IsNullOrEmpty(key) || !extArgs.ContainsKey(key))
                return "";
            return extArgs[key];
        }

        public static void ParseHandshakedArgs(string str)
        {
            log.DebugFormat("Handshaked args: {0}.", str??"null");
            if(string.IsNullOrEmpty(str))
                return;
            var jobj = JObject.Parse(str);
            if(jobj == null)
                return;
            // The options sit under V.Args, and its text is parsed again, so it may be a JSON
            // object or a string holding one, e.g. {"V":{"Args":"{\"vfps\":30}"}}.
            var vobj = jobj.SelectToken("V.Args");
            if(vobj == null)
                return;
            var parameter = vobj.ToString();
            log.InfoFormat("Args: {0}.", parameter);
            if(!string.IsNullOrEmpty(parameter))
            {
                var commarg = JObject.Parse(parameter);
                if(commarg != null)
                    ParseJsonArgs(commarg);
            }
        }

        private static void ParseJsonArgs(JObject jobj)
        {
            if(jobj == null)
                return;
            // Clearing first makes each option set replace the previous one; values already
            // written to AppSettings are kept.
            extArgs.Clear();
            fixedArgs.Clear();
            foreach (var property in jobj)
            {
                if(string.IsNullOrEmpty(property.Key))
                    continue;
                var key = property.Key.ToLower();
                if (IsFixArg(key))
                    RecordAnArg(fixedArgs,key,property.Value.ToString());
                else
                    RecordAnArg(extArgs,property.Key,property.Value.ToString());
            }
            // vcodec is held back and applied after all other fixed options, so the vformat
            // setting is already written when the preferred codec is set.
            var vcdoec = "";
            foreach(var item in fixedArgs)
            {
                if(item.Key == "vcodec")
                    vcdoec = item.Value;
                else
                    ArgToSetting(item.Key,item.Value);
            }
            if(!string.IsNullOrEmpty(vcdoec))
                ArgToSetting("vcodec",vcdoec);
        }
        private static string GetValue(string allstr, int pos)
        {
            // A pair that is only its key, e.g. "lang=", yields "".
            if(allstr.Length <= pos)
                return "";
            return allstr.Substring(pos);
        }
        
        private static void RecordAnArg(Dictionary<string, string> args,string key,string val)
        {
            // Adds the key or overwrites its existing value; a null dictionary is ignored.
            if (args != null)
            {
                if (args.ContainsKey(key))
                    args[key] = val;
                else
                    args.Add(key,val);
            }
        }
        
        /// <summary>
        /// Each case parses and range-checks its value and writes nothing when the check fails.
        /// Fixed names without a case here, such as rectype or savemode, are stored in fixedArgs
        /// but not applied.
        /// </summary>
        private static void ArgToSetting(string key,string val)
        {
            switch (key)
            {
                    case "vformat":
                        AppSettings.OutputVideoFileFormat = val.ToString().ToUpper();
                        break;
                    case "vbitrate":
                        int bitrate;
                        // Accepted range is 1 to 100000.
                        if(int.TryParse(val,out bitrate) && bitrate > 0 && bitrate <= 100000)
                            AppSettings.RecVideoBitrate = bitrate;
                        break;
                    case "vfps":
                        float fps;
                        // Accepts 5 to 60 and truncates, so "29.97" becomes 29.
                        if(float.TryParse(val,out fps) && fps >= 5 && fps <= 60)
                            AppSettings.RecVideoFrameRate = (int)fps;
                        break;
                    case "vcodec":
                        // The codec is applied only together with a non-empty vformat from the
                        // same option set, and the format is upper-cased for the call.
                        if(!fixedArgs.ContainsKey("vformat"))
                            break;
                        var vformat = fixedArgs["vformat"];
                        if(string.IsNullOrEmpty(vformat) || string.IsNullOrEmpty(val))
                            break;
                        CodecHelper.SetPreferredCodec(vformat.ToUpper(),val);
                        break;
                    case "aquality":
                        int quality;
                        if (int.TryParse(val, out quality) && quality >= 0 && quality <= 2)
                            AppSettings.RecAudioQuality = quality == 2 ? "Low" : (quality == 0 ? "High" : "Standard");
                        break;
                    case "recmode":
                        int recmode;
                        if (int.TryParse(val, out recmode) && recmode >= 0 && recmode <= 2)
                            AppSettings.RecPriority = recmode == 1 ? "Quality" : (recmode == 0 ? "Performance" : "Balance");
                        break;
                    case "recmouse":
                        int mouse;
                        if (int.TryParse(val, out mouse) && mouse >= 0 && mouse <= 1)
                            AppSettings.RecIncludeMouse = mouse != 0;
                        break;
                    case "reccountdown":
                        int cdown;
                        if (int.TryParse(val, out cdown) && cdown >= 0 && cdown <= 1)
                            AppSettings.RecShowCountdown = cdown != 0;
                        break;
                    case "recaudioinput":
                        int audinput;
                        if (int.TryParse(val, out audinput) && audinput >= 0 && audinput <= 3)
                            AppSettings.RecAudioInput = audinput == 3 ? "Both" : (audinput == 2 ? "Microphone" : (audinput==0?"None":"System"));
                        break;
                    case "recauto":
                        int autoinput;
                        if (int.TryParse(val, out autoinput))
                            AppSettings.RecRecordOnStart = autoinput == 1;
                        break;
                    case "recmouseclick":
                        int mousclick;
                        if (int.TryParse(val, out mousclick))
                            AppSettings.RecAnimateClickEnabled = mousclick != 0;
                        break;
                    case "recmousespot":
                        int mousehot;
                        if (int.TryParse(val, out mousehot))
                            AppSettings.RecHotspotEnabled = mousehot != 0;
                        break;
            }
        }
    }

    /// <summary>What ArgumentHelper.ParseStartArguments found in the start arguments.</summary>
    public class StartArguments
    {
        /// <summary>The start page's process, which the main window closes once it shows; 0 for none.</summary>
        public int StartPageProcessID { get; set; }
        /// <summary>
        /// Set by "/autoStart" in any letter case.
        /// </summary>
        public bool StartedWithWindows { get; set; }
        public bool IsRestart { get; set; }
        /// <summary>
        /// Holds the language from the first host argument that has one, or "" when there is none.
        /// </summary>
        public string Language { get; set; } = "";
        /// <summary>
        /// Parent, Channel and Handle come from the last host argument.
        /// </summary>
        public string Parent { get; set; } = "";
        public string Channel { get; set; } = "";
        public string Handle { get; set; } = "";
    }
}
