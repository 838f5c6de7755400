/*
 * Hosts an editor assembly in its own application domain and runs it for one edit. Init must be
 * called first, while a WPF Application is running: it lets the main domain find dependency
 * assemblies in the LightEditorSoft folder and hooks application exit. Load builds a domain rooted
 * in that folder, creates the editor's entry object there, calls it through dynamic dispatch, then
 * unloads the domain in the background. The shared apps list holds the entries whose run is in
 * progress, so that exit can stop them.
 */
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.CommUtilities.Services.RecCloud;
using log4net;
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Security.Policy;
using System.Threading.Tasks;
using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
    public static class ChildAppLoader
    {
        static ILog log = LogManager.GetLogger(typeof(ChildAppLoader));

        /// <summary>
        /// An entry is added just before a run and removed after it, whatever the outcome.
        /// </summary>
        static List<AppItem> apps = new List<AppItem>();

        static void Current_Exit(object sender, System.Windows.ExitEventArgs e)
        {
            foreach (var item in apps)
            {
                try
                {
                    // Exceptions are swallowed so that one failing child does not keep the others
                    // from being told to stop.
                    item.Instance.StopApp();
                }
                catch (Exception)
                { }
            }
        }

        //register app domainassembly resolve
        public static void Init()
        {
            AppDomain.CurrentDomain.AssemblyResolve += (sender, args) =>
            {
                string name = new AssemblyName(args.Name).Name;
                //对于 resouces.dll 这种项目内嵌的 resources 资源文件，返回 null，让后续查找处理
                if (name.EndsWith(".resources"))
                    return null;

                // Only the simple name is used, so any version or culture in the request is
                // ignored.
                string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LightEditorSoft", name + ".dll");
                if (File.Exists(path))
                    return Assembly.LoadFrom(path);
                else
                    return null;
            };

            //main app magnement exit
            System.Windows.Application.Current.Exit += Current_Exit;
        }

        public static void Load(EditType editType, string filePath)
        {
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LightEditorSoft", "Zenvitor.LightEditorPro.dll");

            // The path splits into applicationBase "<base>\LightEditorSoft" and appName
            // "Zenvitor.LightEditorPro".
            string applicationBase = Path.GetDirectoryName(path);
            string appName = Path.GetFileNameWithoutExtension(path);

            AppDomainSetup setup = new AppDomainSetup()
            {
                ApplicationName = appName,
                ApplicationBase = applicationBase,
            };

            AppDomain appDomain = AppDomain.CreateDomain(appName, null, setup);

            // The type name comes from the file name, here "Zenvitor.LightEditorPro.AppExtension".
            dynamic app = appDomain.CreateInstanceFromAndUnwrap(path, appName + ".AppExtension");

            AppItem item = new AppItem() { AppDomain = appDomain, Instance = app };

            apps.Add(item);
            // Stays empty when nobody is logged in, so the child receives no user-info path.
            string pass = string.Empty;
            try
            {
                if (Passport.Instance.IsLogin)
                {
                    pass = Path.Combine(AppSettings.UserAppDataPath, "passport.userinfo");
                }
                app.RunApp(pass, AppSettings.Language, Zenvitor.CommUtilities.Native.Config.IsChineseRegion, editType, filePath);

                app.StopApp();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("load child app failed:{0}", ex.Message);
            }

            // Reached even after a failed run, because the catch above swallows the exception.
            apps.Remove(item);
            // Unloading runs on a thread-pool task so Load returns without waiting. Errors there
            // are only written to the console.
            Task.Run(() =>
            {
                try
                {
                    AppDomain.Unload(appDomain);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.Message);
                }
            });
        }
    }
}
