/*
 * Handles starting the application at user logon and relaunching it. Autostart uses a value under
 * the current user's Run registry key and, only when RunAsAdminAlways is set, a Task Scheduler
 * logon task at the highest run level; both pass "/autoStart". The on/off state is cached in
 * isAutoRun, which the enable and disable paths write and IsAutoRun reads. RunSelf relaunches this
 * assembly's file with the current process's elevation.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Security.Principal;
using Microsoft.Win32;
using Microsoft.Win32.TaskScheduler;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class ProgramRunHelper
    {
        private static readonly string regKey = "DormemexRec";
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(ProgramRunHelper));

       private static bool? isAdminRun = null;
        public static bool IsAdminiRun
        {
            get
            {
                try
                {
                    // Cached after the first success. An exception returns false without caching,
                    // so the next read tries again.
                    if (isAdminRun == null)
                    {
                        var id = new WindowsPrincipal(WindowsIdentity.GetCurrent());
                        isAdminRun = id.IsInRole(WindowsBuiltInRole.Administrator);

                    }

                    return isAdminRun.Value;
                }
                catch (Exception e)
                {
                    log.Error("Failed to get admin run value, " + e.Message);
                }

                return false;
            }
        }

        private static bool? isAutoRun = null;
        public static bool IsAutoRun()
        {
            try
            {

                // With an empty cache the registry is checked first, and the scheduled task only
                // when no Run value exists.
                if (isAutoRun == null)
                {

                    if (Registry.GetValue("HKEY_CURRENT_USER\\SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run",
                            regKey, null) !=
                        null)
                    {
                        // In always-admin mode the Run value is deleted, and EnableAutoRun then
                        // writes it again, registers the logon task and caches the combined
                        // result. Otherwise true is returned without filling the cache, so the
                        // registry is read again next time.
                        if (AppSettings.RunAsAdminAlways)
                        {
                            Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run", true)
                                .DeleteValue(regKey);
                            return EnableAutoRun();
                        }

                        return true;
                    }
                    else
                    {
                        using (var ts = new TaskService())
                        {
                            try
                            {
                                var task = ts.GetTask("DormemexREC");
                                // A failed lookup returns false and leaves the cache empty.
                                isAutoRun = task != null;
                                return isAutoRun.Value;
                            }
                            catch (Exception e)
                            {
                                log.Error("Failed to get auto run value, " + e.Message);
                                return false;
                            }

                        }
                    }
                }
            }
            catch (Exception e)
            {
                log.Error("Failed to update old autorun value, " + e.Message);
            }

            // Reached when the value is already cached, or after an exception. In the exception
            // case isAutoRun may still be null, and false is then returned.
            return isAutoRun ?? false;
        }

        public static bool SetAutoRun(bool run)
        {
            if (!run)
                return DisableAutoRun();

            return EnableAutoRun();
        }

        public static void RunAsAdmin(string messageInfo = "")
        {
            // The "runas" verb with shell execute makes Windows ask for elevation, and messageInfo
            // becomes the new instance's command line. Exceptions from Process.Start, such as one
            // from a declined prompt, reach the caller.
            var processInfo = new ProcessStartInfo()
            {
                UseShellExecute = true,
                Verb = "runas",
                Arguments = messageInfo,
                WorkingDirectory = Environment.CurrentDirectory,
                FileName = Assembly.GetExecutingAssembly().Location
            };

            Process.Start(processInfo);
        }

        public static void RunSelf(string messageInfo = "")
        {
            if (IsAdminiRun)
                RunAsAdmin(messageInfo);
            else
                RunAsGeneral(messageInfo);
        }

        public static void RunAsGeneral(string messageInfo = "")
        {
            var processInfo = new ProcessStartInfo()
            {
                UseShellExecute = true,
                Arguments = messageInfo,
                WorkingDirectory = Environment.CurrentDirectory,
                FileName = Assembly.GetExecutingAssembly().Location
            };

            Process.Start(processInfo);
        }

        private static bool EnableAutoRunByRegistry()
        {
            try
            {
                // An existing value counts as enabled as it is; its command line is not compared
                // with the current path.
                if (
                    Registry.GetValue("HKEY_CURRENT_USER\\SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run", regKey,
                        null) != null)
                {
                    return true;
                }
                else
                {
                    string filePath = Assembly.GetExecutingAssembly().Location;

                    Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run", true)
                        .SetValue(regKey, filePath + " /autoStart");

                    return true;
                }

            }
            catch (Exception e)
            {
                log.Error("Failed to enable auto run1, " + e.Message);
            }

            return false;
        }

        private static bool EnableAutoRunByLogonTask()
        {
            // Outside always-admin mode no task is created and false is returned, leaving
            // autostart to the Run value.
            if (!AppSettings.RunAsAdminAlways)
                return false;

            using (var taskService = new TaskService())
            {

                try
                {
                    var task = taskService.GetTask("DormemexREC");
                    // An existing task counts as enabled. A lookup error is only logged, and
                    // registration is still tried below.
                    if (task != null)
                    {
                        return true;
                    }
                }
                catch (Exception e)
                {
                    log.Error("Failed to get auto run task value, " + e.Message);
                }
            }


            var filePath = Assembly.GetExecutingAssembly().Location;
            using (var taskService = new TaskService())
            {
                try
                {
                    var td = taskService.NewTask();
                    td.RegistrationInfo.Description = "Start";
                    td.RegistrationInfo.Author = "Zenvitor company";
                    // The highest run level lets the task start the program elevated at logon
                    // without a prompt.
                    td.Principal.RunLevel = TaskRunLevel.Highest;
                    td.Triggers.Add(new LogonTrigger());
                    td.Actions.Add(new ExecAction(filePath, "/autoStart", null));
                    taskService.RootFolder.RegisterTaskDefinition("DormemexREC", td);
                    return taskService.GetTask("DormemexREC") != null;
                }
                catch (Exception e)
                {
                    log.Error("Failed to enable auto run2, " + e.Message);
                    return false;
                }

            }
        }

        private static bool EnableAutoRun()
        {
            // Both calls always run as separate statements. Autostart counts as on when either
            // succeeds, and that result is cached.
            bool byRegistry = EnableAutoRunByRegistry();
            bool byLogonTask = EnableAutoRunByLogonTask();
            isAutoRun = byRegistry || byLogonTask;
            return isAutoRun.Value;
        }

        private static bool DisableAutoRunByRegistry()
        {
            try
            {
                // IsAutoRun runs first; with an empty cache in always-admin mode it can itself
                // rewrite the Run value and register the task before the value is deleted here.
                // When IsAutoRun reports false, the value stays and true is still returned.
                if (IsAutoRun() &&
                    Registry.GetValue("HKEY_CURRENT_USER\\SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run", regKey,
                        null) != null)
                {
                    Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run", true)
                        .DeleteValue(regKey);
                }

                return true;
            }
            catch (Exception e)
            {
                log.Error("Failed to disable auto run1, " + e.Message);
            }

            return false;
        }

        private static bool DisableAutoRunByLogonTask()
        {
            using (var taskService = new TaskService())
            {
                try
                {
                    // Deletes the task from the root folder, where EnableAutoRunByLogonTask
                    // registers it, then confirms it is gone; no task at all counts as success.
                    if (taskService.GetTask("DormemexREC") != null)
                    {
                        taskService.GetFolder(@"\").DeleteTask("DormemexREC", true);
                        return taskService.GetTask("DormemexREC") == null;
                    }

                    return true;
                }
                catch (Exception e)
                {
                    log.Error("Failed to disable auto run2, " + e.Message);
                    return false;
                }
            }
        }

        private static bool DisableAutoRun()
        {
            bool byRegistry = DisableAutoRunByRegistry();
            bool byLogonTask = DisableAutoRunByLogonTask();
            // The cache becomes false only when both removals succeed. If the registry step
            // succeeds but the task removal fails, isAutoRun stays true and false is returned.
            isAutoRun = !(byRegistry && byLogonTask);
            return byRegistry && byLogonTask;
        }

        public static void setTaskAutoRun(bool isRunAsAdmin)
        {
            if (isRunAsAdmin)
            {
                // EnableAutoRunByLogonTask reads AppSettings.RunAsAdminAlways, not this parameter,
                // so that setting must already be true or no task is created. The task is added
                // only when autostart is already on.
                if (IsAutoRun())
                {
                    EnableAutoRunByLogonTask();
                }
            }
            else
            {
                // Turning admin mode off removes only the task; the Run value and the cache are
                // left as they are.
                DisableAutoRunByLogonTask();
            }
        }





    }


}
