/*
 * Relays messages to the subscribers of two static events: Info and Debug both raise LogInfoEvent,
 * Error raises LogErrorEvent, and with no subscriber the message is dropped.
 */
namespace Zenvitor.Media.Editing
{
    using System;
    using System.Diagnostics;

    public class Log
    {
        public delegate void WriteLog(String info);

        public static event WriteLog LogInfoEvent;

        public static event WriteLog LogErrorEvent;

        public static void Info(String message)
        {
            LogInfoEvent?.Invoke(message);
        }

        public static void Debug(String message)
        {
            LogInfoEvent?.Invoke(message);
        }

        public static void Error(String message)
        {
            LogErrorEvent?.Invoke(message);
        }
    }
}
