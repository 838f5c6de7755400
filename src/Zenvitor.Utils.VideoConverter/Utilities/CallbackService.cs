/*
 * Holds the host application's callbacks for registration state, app values and settings, and
 * calls them on demand. A missing callback or any exception becomes false, a default value or a
 * no-op, so the library runs without a host. Settings changes from the host are re-raised through
 * AppSettingsChanged.
 */
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using System;
using System.ComponentModel;

namespace Zenvitor.Utils.VideoConverter.Utilities
{
    internal static class CallbackService
    {
        /// <summary>
        /// Setters are public but getters private, so only the methods below can invoke the stored
        /// delegates.
        /// </summary>
        public static Func<bool> GetIsRegisteredCallback { private get; set; }
        public static event PropertyChangedEventHandler AppSettingsChanged;
        public static Func<string, object> GetAppCallback { private get; set; }
        public static Func<string, object> GetAppSettingsCallback { private get; set; }
        public static Action<string, object> SetAppSettingsCallback { private get; set; }

        public static bool IsRegistered()
        {
            // Copying to a local before the null check keeps a concurrent SetCallbacks from
            // nulling the delegate between the check and the call.
            var callback = GetIsRegisteredCallback;
            if (callback != null)
            {
                try
                {
                    return callback();
                }
                catch
                {
                }
            }

            return false;
        }

        public static T AppGet<T>(string name)
        {
            var callback = GetAppCallback;
            if (callback != null)
            {
                try
                {
                    // Cast failures are swallowed: with T as int, a callback returning null or a
                    // string makes the cast throw and the method returns 0.
                    return (T)callback(name);
                }
                catch
                {
                }
            }

            return default(T);
        }

        public static T AppSettingsGet<T>(string name)
        {
            var callback = GetAppSettingsCallback;
            if (callback != null)
            {
                try
                {
                    return (T)callback(name);
                }
                catch
                {
                }
            }

            return default(T);
        }

        public static void AppSettingsSet(string name, object value)
        {
            var callback = SetAppSettingsCallback;
            if (callback != null)
            {
                try
                {
                    callback(name, value);
                }
                catch
                {
                }
            }
        }

        public static void OnAppSettingsChanged(object sender, PropertyChangedEventArgs e)
        {
            AppSettingsChanged.Raise(sender, e);
        }
    }
}
