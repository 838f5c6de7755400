/*
 * Forwards error, info and warning messages to one delegate the host assigns, passing the level
 * name, the caller's function name and the text; while logWrite is null every call does nothing.
 */
using System;

namespace Zenvitor.CommUtilities.Base.V2
{
    public class LogHelper
    {
        public enum ErrorType
        {
            Error = 0,
            Info = 1,
            Warning = 2
        }

        public static Action<string, string, string> logWrite;

        public static void Error(string fucname, string data)
        {
            logWrite?.Invoke(ErrorType.Error.ToString(), fucname, data);
        }

        public static void Info(string fucname, string data)
        {
            logWrite?.Invoke(ErrorType.Info.ToString(), fucname, data);
        }

        public static void Warning(string fucname, string data)
        {
            logWrite?.Invoke(ErrorType.Warning.ToString(), fucname, data);
        }
    }
}
