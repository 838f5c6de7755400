using Zenvitor.Utils.VideoGrabber.Utilities;
using log4net;
using System;
using System.ComponentModel;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Zenvitor.Utils.VideoGrabber
{
    /// <summary>
    /// Static entry point the host calls to bring the grabber up and down, and to hand it the
    /// callbacks and change notices that CallbackService passes on. Its public methods are
    /// synchronized on the type.
    /// </summary>
    public static class Initialization
    {
        private static readonly ILog AnotarLogger = LogManager.GetLogger("Zenvitor.Utils.VideoGrabber.Initialization");

        /// <summary>Starts logging and the RTMP sniffer (DetectedRtmpService.DetectedRtmp).</summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void Initialize()
        {
            VideoConverter.Initialization.InitializeLog4Net(@"Zenvitor.Utils.VideoGrabber.dll.log");
            var assembly = Assembly.GetExecutingAssembly();
            AnotarLogger.InfoFormat(@"{0} @ {1} @ {2} ({3} @ {4})",
                assembly.GetAssemblyAttribute<AssemblyFileVersionAttribute>()?.Version ?? assembly.GetName().Version.ToString(),
                Environment.Version,
                Environment.OSVersion,
                Environment.Is64BitProcess ? 64 : 32,
                Environment.Is64BitOperatingSystem ? 64 : 32);
            try
            {
                Singleton<DetectedRtmpService>.Instance.Startup();
            }
            catch (Exception ex)
            {
                // Without rtmpsrv.exe beside the host, only the HTTP detection runs.
                AnotarLogger.Error("rtmpsrv", ex);
            }
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void UnInitialize()
        {
            SetCallbacks();
            Singleton<DetectedRtmpService>.Release();
            AnotarLogger.Info(@"");
            LogManager.ShutdownRepository(Assembly.GetExecutingAssembly());
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void SetCallbacks(Func<bool> getIsRegisteredCallback = null,
            Func<string, string> getLanguageCallback = null,
            Func<string> getCurrentLanguageNameCallback = null,
            Func<string, object> getAppCallback = null,
            Func<string, object> getAppSettingsCallback = null,
            Action<string, object> setAppSettingsCallback = null)
        {
            CallbackService.GetIsRegisteredCallback = getIsRegisteredCallback;
            CallbackService.GetLanguageCallback = getLanguageCallback;
            CallbackService.GetCurrentLanguageNameCallback = getCurrentLanguageNameCallback;
            CallbackService.GetAppCallback = getAppCallback;
            CallbackService.GetAppSettingsCallback = getAppSettingsCallback;
            CallbackService.SetAppSettingsCallback = setAppSettingsCallback;
        }

        /// <summary>
        /// Hands the host our settings-changed and language-changed handlers, for it to subscribe
        /// to its own change notices.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void SetHandlers(Action<PropertyChangedEventHandler> appSettingsChangedHandler = null,
            Action<EventHandler> languageChangedHandler = null)
        {
            appSettingsChangedHandler.Raise(CallbackService.OnAppSettingsChanged);
            languageChangedHandler.Raise(CallbackService.OnLanguageChanged);
        }
    }
}
