/*
 * Formats log messages with a severity tag and hands them to one caller-supplied callback,
 * prefixing each with the calling class and method when these can be found. A lazily created
 * shared instance is reached through Log, while the callback is a static field, so messages
 * written before it is assigned are lost. The single-argument methods find their caller from the
 * stack trace; the three-argument overloads take both names from the caller instead. Text is laid
 * out as Class::Method: message.
 */
using System;
using System.Diagnostics;
using System.Reflection;

namespace Zenvitor.CommUtilities.Services.Helper
{
    public class LogHelper
    {
        /// <summary>
        /// Guards the lazy creation in Log so concurrent first reads share one instance.
        /// </summary>
        private static object logLock = new object();

        /// <summary>
        /// Receives the level tag and the formatted text; as a public static field, the last
        /// assignment serves every caller, and while it is null each write is a silent no-op.
        /// </summary>
        public static Action<string, string> logWrite;
        private static LogHelper log;

        public static LogHelper Log {
            get
            {
                // The lock is taken on every read, not only the first; once created, the instance
                // is never replaced.
                lock (logLock)
                {
                    if (log == null) {
                        log = new LogHelper();
                    }
                }

                return log;
            }
        }

        /// <summary>
        /// Write Log
        /// </summary>
        /// <param name="content"></param>
        public void w(string content) {
            // Both names start empty so a failed or partial lookup leaves the message with no
            // prefix rather than half of one.
            string className = string.Empty;
            string funcName = string.Empty;

            try
            {
                StackTrace stackTrace = new StackTrace();
                StackFrame[] frames = stackTrace.GetFrames();
                // Index 0 is this method, so index 1 is its caller; a constructor yields a
                // ConstructorInfo, which the as-cast turns to null, leaving the names empty.
                MethodInfo method = frames[1].GetMethod() as MethodInfo;
                if (method != null)
                {
                    funcName = method.Name;         // Get The Function Name That Call The Notif
                    className = method.DeclaringType.Name;  // Get The Class Name That Contain The Function
                }
            }
            catch (Exception)
            {
            }

            // For example, a call from Foo.Bar with "x" sends "Foo::Bar: x"; if either name is
            // missing, only the raw text is sent.
            if (!string.IsNullOrEmpty(className) && !string.IsNullOrEmpty(funcName))
            {
                logWrite?.Invoke("WARN", string.Format("{0}::{1}: {2}", className, funcName, content));
            }
            else
            {
                logWrite?.Invoke("WARN", content);
            }
        }

        /// <summary>
        /// Write Log
        /// </summary>
        /// <param name="content"></param>
        public void i(string content)
        {
            string className = string.Empty;
            string funcName = string.Empty;

            try
            {
                StackTrace stackTrace = new StackTrace();
                StackFrame[] frames = stackTrace.GetFrames();
                // Same caller lookup as in w; only the INFO tag differs.
                MethodInfo method = frames[1].GetMethod() as MethodInfo;
                if (method != null)
                {
                    funcName = method.Name;         // Get The Function Name That Call The Notif
                    className = method.DeclaringType.Name;  // Get The Class Name That Contain The Function
                }
            }
            catch (Exception)
            {
            }

            if (!string.IsNullOrEmpty(className) && !string.IsNullOrEmpty(funcName))
            {
                logWrite?.Invoke("INFO", string.Format("{0}::{1}: {2}", className, funcName, content));
            }
            else
            {
                logWrite?.Invoke("INFO", content);
            }

        }

        /// <summary>
        /// Write Log
        /// </summary>
        /// <param name="content"></param>
        public void e(string content)
        {
            string className = string.Empty;
            string funcName = string.Empty;

            try
            {
                StackTrace stackTrace = new StackTrace();
                StackFrame[] frames = stackTrace.GetFrames();
                MethodInfo method = frames[1].GetMethod() as MethodInfo;
                if (method != null)
                {
                    funcName = method.Name;         // Get The Function Name That Call The Notif
                    className = method.DeclaringType.Name;  // Get The Class Name That Contain The Function
                }
            }
            catch (Exception)
            {
            }

            if (!string.IsNullOrEmpty(className) && !string.IsNullOrEmpty(funcName))
            {
                logWrite?.Invoke("ERRO", string.Format("{0}::{1}: {2}", className, funcName, content));
            }
            else
            {
                logWrite?.Invoke("ERRO", content);
            }

        }

        /// <summary>
        /// Write Log
        /// </summary>
        /// <param name="content"></param>
        public void e(Exception ex)
        {
            // A null exception is dropped with no callback, unlike the string overloads, which
            // still invoke it for null text.
            if (ex == null) {
                return;
            }

            string className = string.Empty;
            string funcName = string.Empty;

            try
            {
                StackTrace stackTrace = new StackTrace();
                StackFrame[] frames = stackTrace.GetFrames();
                MethodInfo method = frames[1].GetMethod() as MethodInfo;
                if (method != null)
                {
                    funcName = method.Name;         // Get The Function Name That Call The Notif
                    className = method.DeclaringType.Name;  // Get The Class Name That Contain The Function
                }
            }
            catch (Exception)
            {
            }

            if (!string.IsNullOrEmpty(className) && !string.IsNullOrEmpty(funcName))
            {
                // ex.ToString() carries the type, message and stack trace, so one entry may span
                // several lines.
                logWrite?.Invoke("ERRO", string.Format("{0}::{1}: {2}", className, funcName, ex.ToString()));
            }
            else
            {
                logWrite?.Invoke("ERRO", ex.ToString());
            }

        }

        /// <summary>
        /// Write Log
        /// </summary>
        /// <param name="content"></param>
        public void w(string className,string funcName,string content)
        {
            // No stack walk here: the given names are used as they are, and string.Format renders
            // a null one as empty.
            logWrite?.Invoke("WARN", string.Format("{0}::{1}: {2}",className,funcName,content));
        }

        /// <summary>
        /// Write Log
        /// </summary>
        /// <param name="content"></param>
        public void i(string className, string funcName, string content)
        {
            logWrite?.Invoke("INFO", string.Format("{0}::{1}: {2}", className, funcName, content));
        }

        /// <summary>
        /// Write Log
        /// </summary>
        /// <param name="content"></param>
        public void e(string className, string funcName, string content)
        {
            logWrite?.Invoke("ERRO", string.Format("{0}::{1}: {2}", className, funcName, content));
        }
    }


}
