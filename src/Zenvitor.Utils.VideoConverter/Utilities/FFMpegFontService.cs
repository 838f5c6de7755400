/*
 * Prepares fontconfig for the FFmpeg layer by writing a fonts.conf that points at the system fonts
 * folder and a shared cache folder, then builds the font cache on a low-priority background task.
 * Initializing is set while that task runs; Initialized is set only when the native layer reports
 * its finish state through InitFish. Callers queue completion callbacks, and the task's
 * continuation drains them, passing each the same Initialized value.
 */
using Zenvitor.Media.FFMpeg;
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Permissions;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Utilities
{
    internal static class FFMpegFontService
    {
        private static readonly ManualResetEventSlim InitializingEvent = new ManualResetEventSlim();
        private static readonly ManualResetEventSlim InitializedEvent = new ManualResetEventSlim();

        /// <summary>
        /// Completion callbacks, null entries included, waiting for the running font job; each is
        /// dequeued and called at most once.
        /// </summary>
        public static readonly ConcurrentQueue<Action<bool>> InitializeEndList = new ConcurrentQueue<Action<bool>>();

        static FFMpegFontService()
        {
            CommonClass.InitFish += CommonClassOnInitFinish;
        }

        public static bool Initializing
        {
            get
            {
                return InitializingEvent.IsSet;
            }
        }

        public static bool Initialized
        {
            get
            {
                return InitializedEvent.IsSet;
            }
        }

        public static bool CheckAsync(Action initializeBegin = null, Action<bool> initializeEnd = null)
        {
            var fontConfig = Resources.VDC.__ResourceCommon.FontConfig;
            // Lookbehind and lookahead keep the tags and replace only their inner text; lazy
            // matching with Singleline treats each tag pair separately even when its content spans
            // lines.
            fontConfig = Regex.Replace(fontConfig, @"(?<=<dir>).*?(?=</dir>)", Environment.GetFolderPath(Environment.SpecialFolder.Fonts), RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant);
            fontConfig = Regex.Replace(fontConfig, @"(?<=<cachedir>).*?(?=</cachedir>)", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Application.CompanyName, Application.ProductName, "LOCAL_APPDATA_FONTCONFIG_CACHE"), RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant);

            try
            {
                var path = Path.Combine(Application.StartupPath, @"etc\fonts\fonts.conf");
                new FileIOPermission(FileIOPermissionAccess.AllAccess, path).Demand();
                // Any failure here, such as an unwritable program folder, is ignored and leaves
                // whatever fonts.conf is present unchanged.
                File.WriteAllText(path, fontConfig);
            }
            catch
            {
            }

            // Returns true without starting the job only when test.srt exists in the current
            // directory, fonts.conf exists, and the GetFontCachePath folder holds files totalling
            // more than zero bytes.
            if (File.Exists("test.srt"))
            {
                var path = Path.Combine(new string[] { Application.StartupPath + @"\etc\fonts\fonts.conf" });
                if (File.Exists(path))
                {
                    var directoryInfo = new DirectoryInfo(CommonClass.GetFontCachePath(path));
                    if (directoryInfo.Exists)
                    {
                        var fileInfos = directoryInfo.GetFiles();
                        if (fileInfos.Any())
                        {
                            if (fileInfos.Sum(file => file.Length) > 0)
                            {
                                return true;
                            }
                        }
                    }
                }
            }

            Initialize(initializeBegin, initializeEnd);
            // Waits at most 100 ms; false means the cache is still being built and initializeEnd
            // will report the outcome later.
            return InitializedEvent.Wait(TimeSpan.FromMilliseconds(100));
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void Initialize(Action initializeBegin = null, Action<bool> initializeEnd = null)
        {
            // Queued before the running check, so a call made while a job is in progress still
            // gets its callback from that job's continuation.
            InitializeEndList.Enqueue(initializeEnd);

            if (initializeBegin != null)
            {
                initializeBegin();
            }

            if (!Initializing)
            {
                InitializingEvent.Set();
                // Initialized is cleared so a new run reports true only if the finish event
                // arrives again.
                InitializedEvent.Reset();

                // The continuation uses the caller's synchronization context, so Initialize needs
                // a thread that has one, such as the WinForms UI thread, where callbacks then run;
                // otherwise FromCurrentSynchronizationContext throws.
                Task.Factory.StartNew(() =>
                    {
                        CommonClass.InitFonts();
                        InitializingEvent.Reset();
                    }
                    , CancellationToken.None
                    , TaskCreationOptions.None
                    , Infrastructure.Helper.PriorityTaskScheduler.BelowNormal).ContinueWith(
                        task =>
                        {
                            // Read once so every queued callback gets the same result; it is true
                            // only if the InitFish event set Initialized.
                            var initialized = Initialized;
                            Action<bool> handler;
                            while (InitializeEndList.TryDequeue(out handler))
                            {
                                if (handler != null)
                                {
                                    handler(initialized);
                                }
                            }
                        }
                        , CancellationToken.None
                        , TaskContinuationOptions.None
                        , TaskScheduler.FromCurrentSynchronizationContext());
            }
        }

        private static void CommonClassOnInitFinish(Progress_EventData data, EventArgs eventArgs)
        {
            if (data.taskstate == Taskstate.InitFish)
            {
                InitializedEvent.Set();
            }
        }
    }
}
