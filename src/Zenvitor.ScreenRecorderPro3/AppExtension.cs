/*
 * Hosts the WPF App inside the AppDomain that an EXE stub calls into, which is why the class
 * derives from MarshalByRefObject. The constructor runs first: it lets dependent DLLs load from
 * the base directory or its parent, and it makes this assembly the domain's entry assembly. RunApp
 * then does one of three things: it starts the App once, hands off to an already running instance
 * found through a named mutex, or re-activates the main window. StopApp shuts the App down and
 * clears it, so a later RunApp starts it again.
 */
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Native;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using GalaSoft.MvvmLight;
using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using Config = Zenvitor.CommUtilities.Native.Config;

namespace Zenvitor.ScreenRecorderPro3
{
    public class AppExtension : MarshalByRefObject
    {
        /// <summary>
        /// Null until RunApp creates the App, and null again after StopApp; RunApp uses this to
        /// tell a first start from a repeat call.
        /// </summary>
        App app;
        // Used by EXE stub to call into this AppDomain
        public AppExtension()
        {
            //必须注册这个事件，否则可能外部引用不到dll
            AppDomain.CurrentDomain.AssemblyResolve
                += (sender, args) =>
                  {
                      string name = new AssemblyName(args.Name).Name;
                      // Satellite resource assemblies get null, which leaves them to the runtime.
                      // Any other name is tried as "<name>.dll" in the base directory, then in its
                      // parent directory.
                      if(name.EndsWith(".resources"))
                          return null;
                      var assemblyPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name + ".dll");
                      if(File.Exists(assemblyPath))
                          return Assembly.LoadFrom(assemblyPath);
                      assemblyPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", name + ".dll");
                      if(File.Exists(assemblyPath))
                          return Assembly.LoadFrom(assemblyPath);
                      return null;
                  };
            var dm = new AppDomainManager();
            // Reflection on private fields makes the domain report this assembly as its entry
            // assembly.
            dm.GetType().GetField("m_entryAssembly", BindingFlags.Instance | BindingFlags.NonPublic)
              .SetValue(dm, typeof(AppExtension).Assembly);
            var currentDomain = AppDomain.CurrentDomain;
            currentDomain.GetType().GetField("_domainManager", BindingFlags.NonPublic | BindingFlags.Instance)
                         .SetValue(currentDomain, dm);
        }

        public void RunApp(string userInfo, string language, bool isCnRegion)
        {
            try
            {
                if(app == null)
                {
                    // The mutex is named after the assembly's GUID attribute and is created by the
                    // App, so finding it means an instance is already running.
                    string mutexGuid = ((GuidAttribute)Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), typeof(GuidAttribute))).Value;
                    if(IsMutexExisting(mutexGuid))
                    {
                        var handle = AppSettings.GetMainWindowHandle();
                        if(handle != 0)
                            Zenvitor.Utils.WinAPI.Win32.SendArgs((IntPtr) handle, "SHOW_MAIN_WINDOW");
                        return;
                    }
                    App.UserInfo = userInfo;
                    App.InitLanguage = language;
                    Config.RefreshRegion(isCnRegion);
                    app = new App(); //for create mutex.
                    app.InitializeComponent();
                    app.Run();
                }
                else {
                    ViewModelLocator.Instance.Main.ActivateWindow();
                }
            }
            catch(Exception)
            {
                // There is no "Main window" to show an error message, if even anything fails above.
            }
        }

        public void StopApp()
        {
            if(app != null)
            {
                app.Shutdown();
                app = null;
            }
        }

        bool IsMutexExisting(string mutexName)
        {
            try
            {
                System.Threading.Mutex.OpenExisting(mutexName);
                return true;
            }
            catch(System.Threading.WaitHandleCannotBeOpenedException)
            {
                // Only this exception means no such mutex exists; any other failure propagates to
                // the catch in RunApp.
                return false;
            }
        }
    }
}
