/*
 * Runs child applications in their own AppDomains and tracks those still running. The static
 * constructor installs an assembly resolver for the main domain and an application Exit handler.
 * Load creates a domain named after the assembly file, creates the child's entry object there and
 * records it in the shared apps list. It then runs and stops the child, removes it from the list
 * and unloads the domain on the thread pool. The Exit handler calls StopApp on whatever is still
 * listed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;

namespace Zenvitor.LightEditorPro
{
    /// <summary>
    /// 子应用封装
    /// </summary>
    public class AppItem
    {
        /// <summary>
        /// 子应用域
        /// </summary>
        public AppDomain AppDomain { get; set; }

        /// <summary>
        /// 子应用实体
        /// </summary>
        public object Instance { get; set; }
    }

    /// <summary>
    /// 子应用加载管理器
    /// 负责调度子应用的加载和关闭
    /// </summary>
    public static class ChildAppLoader
    {
        /// <summary>
        /// Holds children from registration until their run in Load ends; Current_Exit walks it on
        /// shutdown.
        /// </summary>
        private static List<AppItem> apps = new List<AppItem>();
        /// <summary>
        /// 构造函数
        /// </summary>
        static ChildAppLoader()
        {
            System.AppDomain.CurrentDomain.AssemblyResolve += (sender, args) =>
            {
                var name = new AssemblyName(args.Name).Name;
                //排除资源集加载
                if (name.EndsWith(".resources"))
                {
                    return null;
                }

                string appPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name, name + ".exe");
                if (File.Exists(appPath))
                {
                    return Assembly.LoadFrom(appPath);
                }
                return null;
            };

            // Attached in the static constructor, so Application.Current must exist the first time
            // this class is used.
            System.Windows.Application.Current.Exit += Current_Exit;
        }

        private static void Current_Exit(object sender, System.Windows.ExitEventArgs e)
        {
            // Failures to stop are ignored so that one child cannot keep the others from being
            // stopped.
            foreach (var item in apps)
            {
                try
                {
                    ((dynamic)item.Instance).StopApp();
                }
                catch (Exception ex)
                {

                }
            }
        }

        /// <summary>
        /// 加载子应用
        /// </summary>
        /// <param name="assemblyPath"></param>
        public static async void Load(string assemblyPath)
        {
            //子应用目录
            string extensionDir = Path.GetDirectoryName(assemblyPath);

            //子应用名称
            string extensionName = Path.GetFileNameWithoutExtension(assemblyPath);

            //创建子应用域
            AppDomain appDomain = AppDomain.CreateDomain(extensionName, null, new AppDomainSetup()
            {
                ApplicationName = extensionName,
                ApplicationBase = extensionDir
            });


            //创建子应用实体
            //注意:在子应用实现IAppLoader接口时指定了命名空间和类型名
            dynamic appInstance;
            // The entry type must be named after the file plus ".AppExtension": loading
            // C:\Apps\Foo\Foo.exe creates Foo.AppExtension in a domain whose base is C:\Apps\Foo.
            // On failure the new domain is unloaded and nothing is registered.
            try
            {
                appInstance = appDomain.CreateInstanceFromAndUnwrap(assemblyPath, extensionName + ".AppExtension");
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                try
                {
                    AppDomain.Unload(appDomain);
                }
                catch (Exception)
                {
                }
                return;
            }
            // Registered before running, so the Exit handler can stop the child while it is still
            // running.
            AppItem appItem = new AppItem() { AppDomain = appDomain, Instance = appInstance };
            apps.Add(appItem);

            try
            {
                string userInfoPath = string.Empty;
                // The child receives the passport user info path only when someone is logged in,
                // otherwise an empty string, along with the language and a Chinese-region flag.
                // RunApp and StopApp are called through dynamic, so a missing member fails at run
                // time and is swallowed by the catch below.
                if (CommUtilities.Native.Passport.Passport.Instance.IsLogin)
                {
                    userInfoPath = Path.Combine(AppSettings.UserAppDataPath, "passport.userinfo");
                }
                //启动子应用
                appInstance.RunApp(userInfoPath, AppSettings.Language, CommUtilities.Native.Config.IsChineseRegion);

                //关闭子应用
                appInstance.StopApp();
            }
            catch (Exception ex)
            {

            }

            // Removed whether RunApp succeeded or threw. The method contains no await, so
            // everything up to here runs synchronously on the caller's thread; only the domain
            // unload is pushed to a thread-pool task, and Load does not wait for it.
            apps.Remove(appItem);

            //卸载子应用的域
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
