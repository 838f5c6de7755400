/*
 * A static bridge through which the host assigns delegates for registration status, app values,
 * settings reads and writes, and translated text, which the wrapper methods call when set. The
 * getters and the setting writer swallow any exception, including a failed cast, and fall back to
 * false or default. The language lookups instead return fixed strings when unset. The two On
 * methods re-raise host notifications through the static events and log failures.
 */
using System;

using System.ComponentModel;

using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoGrabber.Utilities {
    internal static class CallbackService {
        /// <summary>
        /// The setter is public but the getter private, so outside code can only assign a delegate
        /// and must invoke it through the wrappers below.
        /// </summary>
        public static Func<bool> GetIsRegisteredCallback { private get; set; }

        public static Func<string, string> GetLanguageCallback { private get; set; }

        public static Func<string> GetCurrentLanguageNameCallback { private get; set; }

        public static Func<string, object> GetAppCallback { private get; set; }
        public static Func<string, object> GetAppSettingsCallback { private get; set; }
        public static Action<string, object> SetAppSettingsCallback { private get; set; }

        public static event PropertyChangedEventHandler AppSettingsChanged;
        public static event EventHandler LanguageChanged;

        public static bool IsRegistered() {
            try {
                if (GetIsRegisteredCallback != null) return GetIsRegisteredCallback();
            }
            catch {
                // ignored
            }

            return false;
        }

        public static T AppGet<T>(string name) {
            try {
                if (GetAppCallback != null) {
                    // A stored value of another type makes this cast throw, and the catch turns
                    // that into default; for example, AppGet<int> on a stored string yields 0.
                    return (T)GetAppCallback(name);
                }
            }
            catch {
                // ignored
            }

            return default;
        }

        public static T AppSettingsGet<T>(string name) {
            try {
                if (GetAppSettingsCallback != null) {
                    return (T)GetAppSettingsCallback(name);
                }
            }
            catch {
                // ignored
            }

            return default;
        }

        public static void AppSettingsSet(string name, object value) {
            try {
                if (SetAppSettingsCallback != null) {
                    SetAppSettingsCallback(name, value);
                }
            }
            catch {
                // ignored
            }
        }

        public static void OnAppSettingsChanged(object sender, PropertyChangedEventArgs e) {
            try {
                // Exceptions coming out of Raise are logged and not rethrown to the host.
                AppSettingsChanged.Raise(sender, e);
            }
            catch (Exception ex) { AnotarLogger.Error(nameof(OnAppSettingsChanged), ex); }
        }

        public static string LanguageGet(string name) {
            // Unlike the getters, this does not catch, so an exception from the callback reaches
            // the caller.
            return GetLanguageCallback == null ? "#NULL#" : GetLanguageCallback(name);
        }

        public static string CurrentLanguageName() {
            return GetCurrentLanguageNameCallback == null ? "English" : GetCurrentLanguageNameCallback();
        }

        public static void OnLanguageChanged(object sender, EventArgs e) {
            try {
                LanguageChanged.Raise(sender, e);
            }
            catch (Exception ex) { AnotarLogger.Error(nameof(OnLanguageChanged), ex); }
        }

        /// <summary>
        /// Static field initializers run before any member of the class is first used, so the On
        /// methods can log even though this field is declared after them.
        /// </summary>
        private static log4net.ILog AnotarLogger = log4net.LogManager.GetLogger("Zenvitor.Utils.VideoGrabber.Utilities.CallbackService");

    }
}
