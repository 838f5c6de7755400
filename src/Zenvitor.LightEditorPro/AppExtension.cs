/*
 * Hosts the editor's WPF application behind a MarshalByRefObject so it can be driven across app
 * domains. The constructor installs an assembly resolver and makes this assembly the domain's
 * reported entry assembly. RunApp then starts the App once, or reactivates its window on later
 * calls. StopApp shuts it down and clears it so RunApp can start it again. A mutex named from the
 * assembly's Guid attribute detects an instance already running; in that case the existing main
 * window is told to show and nothing starts.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using Zenvitor.CommUtilities.Native;
using Zenvitor.Utils.WinAPI;
using Zenvitor.LightEditorPro.ViewModels;
using System.Windows;
using Zenvitor.CommUtilities.Services.RecCloud;
using System.Runtime.InteropServices;

namespace Zenvitor.LightEditorPro
{
    public class AppExtension : MarshalByRefObject
    {
        private App app;

        public AppExtension()
        {
            // Resolution tries the base directory first, then its parent folder; resource
            // satellite lookups return null so default culture fallback applies.
            AppDomain.CurrentDomain.AssemblyResolve += (sender, args) =>
            {
                string name = new AssemblyName(args.Name).Name;
                if (name.EndsWith(".resources"))
                {
                    return null;
                }
                string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name + ".dll");
                if (File.Exists(path))
                {
                    return Assembly.LoadFrom(path);
                }
                string plugpath1 = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", name + ".dll");
                if (File.Exists(plugpath1))
                {
                    return Assembly.LoadFrom(plugpath1);
                }
                return null;
            };

            // Writing the private m_entryAssembly field makes Assembly.GetEntryAssembly report
            // this assembly; if the runtime lacks that field, GetField returns null and the
            // constructor throws.
            var test = new AppDomainManager();
            var fieldInfo = test.GetType().GetField("m_entryAssembly",
                   BindingFlags.NonPublic | BindingFlags.Instance);
            fieldInfo.SetValue(test, typeof(AppExtension).Assembly);

            AppDomain domain = AppDomain.CurrentDomain;
            // The manager only takes effect once stored in the domain's private _domainManager
            // field.
            var field = domain.GetType().GetField("_domainManager",
                   BindingFlags.NonPublic | BindingFlags.Instance);
            field.SetValue(domain, test);
        }

        public void RunApp(string userInfo, string language, bool isCnRegion, EditType editType, string filePath)
        {
            try
            {
                // A second call while the app exists only reactivates the window.
                if (app == null)
                {
                    LightEditorMain.SetEditType(editType);
                    LightEditorMain.FilePath = filePath;

                    // A missing Guid attribute makes the cast null and throws, which the outer
                    // catch swallows.
                    var guidAttribute = (GuidAttribute)System.Attribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly(), typeof(GuidAttribute));
                    var mutexName = guidAttribute.Value;
                    if (IsMutexExisting(mutexName))
                    {
                        var handle = AppSettings.GetMainWindowHandle();
                        if (handle != 0)
                        {
                            Win32.SendArgs(new IntPtr(handle), "SHOW_MAIN_WINDOW");
                        }
                        return;
                    }

                    App.UserInfo = userInfo;
                    App.InitLanguage = language;
                    Config.RefreshRegion(isCnRegion);
                    app = new App();
                    app.InitializeComponent();
                    // Run blocks until the application shuts down.
                    app.Run();
                }
                else
                {
                    ViewModelLocator.Instance.Main.ActivateWindow?.Invoke(true);
                }
            }
            catch { }
        }

        public void StopApp()
        {
            if (app != null)
            {
                app.Shutdown();
                app = null;
            }
        }

        private bool IsMutexExisting(string mutexName)
        {
            try
            {
                // Only a mutex already created elsewhere opens; other exceptions propagate to
                // RunApp's catch.
                Mutex.OpenExisting(mutexName);
                return true;
            }
            catch (WaitHandleCannotBeOpenedException)
            {
                return false;
            }
        }
    }
}
