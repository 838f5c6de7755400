/*
 * Routes log messages through one static delegate, tagging each with a level and, where it can,
 * the calling class and method. A lazily created shared instance exposes w, i and e for warn, info
 * and error. The single-argument forms look up the caller from the stack trace, while the
 * three-argument forms take the class and method names as given. Nothing is written anywhere
 * unless the host assigns logWrite.
 */
using System;
using System.Diagnostics;
using System.Reflection;

namespace Zenvitor.CommUtilities.Services.Base
{
    public class LogHelper
    {
        /// <summary>
        /// Sink for every log call: the first argument is the level tag ("WARN", "INFO" or "ERRO")
        /// and the second is the formatted text. While it is null, all logging calls do nothing.
        /// </summary>
        public static Action<string, string> logWrite;

        /// <summary>
        /// Guards creation of the shared instance so that concurrent first reads of Log still
        /// produce one object.
        /// </summary>
        private static object logLock = new object();

        private static LogHelper log;

        public static LogHelper Log
        {
            get
            {
                lock (logLock)
                {
                    if (log == null)
                        log = new LogHelper();
                }

                return log;
            }
        }

        /// <summary>
        /// Log Warn
        /// </summary>
        public void w(string content)
        {
            string className = string.Empty;
            string funcName = string.Empty;

            // Any failure while reading the stack is ignored, so the message is still written,
            // just without a prefix.
            try
            {
                // Frame 0 is this method, so frame 1 is whoever called w. The cast yields null for
                // a constructor caller, which leaves both names empty.
                var mi = new StackTrace().GetFrames()[1].GetMethod() as MethodInfo;

                if (mi != null)
                {
                    funcName = mi.Name;
                    className = mi.DeclaringType.Name;
                }
            }
            catch (Exception) { }

            // Example: a call from OrderService.Save with "retry" is written as
            // "OrderService::Save: retry". If either name is missing, only "retry" is sent.
            if (!string.IsNullOrEmpty(className) && !string.IsNullOrEmpty(funcName))
            {
                logWrite?.Invoke("WARN", $"{className}::{funcName}: {content}");
            }
            else
            {
                logWrite?.Invoke("WARN", content);
            }
        }

        /// <summary>
        /// Log Info
        /// </summary>
        public void i(string content)
        {
            string className = string.Empty;
            string funcName = string.Empty;

            try
            {
                var mi = new StackTrace().GetFrames()[1].GetMethod() as MethodInfo;

                if (mi != null)
                {
                    funcName = mi.Name;
                    className = mi.DeclaringType.Name;
                }
            }
            catch (Exception) { }

            if (!string.IsNullOrEmpty(className) && !string.IsNullOrEmpty(funcName))
            {
                logWrite?.Invoke("INFO", $"{className}::{funcName}: {content}");
            }
            else
            {
                logWrite?.Invoke("INFO", content);
            }
        }

        /// <summary>
        /// Log Error With Content
        /// </summary>
        public void e(string content)
        {
            string className = string.Empty;
            string funcName = string.Empty;

            try
            {
                var mi = new StackTrace().GetFrames()[1].GetMethod() as MethodInfo;

                if (mi != null)
                {
                    funcName = mi.Name;
                    className = mi.DeclaringType.Name;
                }
            }
            catch (Exception) { }

            if (!string.IsNullOrEmpty(className) && !string.IsNullOrEmpty(funcName))
            {
                logWrite?.Invoke("ERRO", $"{className}::{funcName}: {content}");
            }
            else
            {
                logWrite?.Invoke("ERRO", content);
            }
        }

        /// <summary>
        /// Log Error With Exception
        /// </summary>
        public void e(Exception ex)
        {
            // A null exception is dropped silently rather than logged as an empty error.
            if (ex == null)
                return;

            string className = string.Empty;
            string funcName = string.Empty;

            try
            {
                var mi = new StackTrace().GetFrames()[1].GetMethod() as MethodInfo;

                if (mi != null)
                {
                    funcName = mi.Name;
                    className = mi.DeclaringType.Name;
                }
            }
            catch (Exception) { }

            if (!string.IsNullOrEmpty(className) && !string.IsNullOrEmpty(funcName))
            {
                // ToString includes the exception type, message and stack trace, not just the
                // message.
                logWrite?.Invoke("ERRO", $"{className}::{funcName}: {ex.ToString()}");
            }
            else
            {
                logWrite?.Invoke("ERRO", ex.ToString());
            }
        }

        /// <summary>
        /// Log Warn
        /// </summary>
        public void w(string className, string funcName, string content)
        {
            // These overloads skip the stack inspection and always add the prefix, even when the
            // supplied names are null or empty, which gives "::: " before the content.
            logWrite?.Invoke("WARN", $"{className}::{funcName}: {content}");            
        }

        /// <summary>
        /// Log Info
        /// </summary>
        public void i(string className, string funcName, string content)
        {
            logWrite?.Invoke("INFO", $"{className}::{funcName}: {content}");
        }

        /// <summary>
        /// Log Error
        /// </summary>
        public void e(string className, string funcName, string content)
        {
            logWrite?.Invoke("ERRO", $"{className}::{funcName}: {content}");
        }
    }
}
