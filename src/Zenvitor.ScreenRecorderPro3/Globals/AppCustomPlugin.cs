/*
 * Downloads a plugin installer from PluginDownloadUrl, runs it silently into the folder of
 * ExecFile, and reports each stage through events. Update raises OnRequesting and then starts an
 * asynchronous download through the EasyHttp instance. The download's completion callback either
 * raises OnError, or raises OnDownloadCompleted and then calls Install, so installation runs
 * inside that callback. The plugin's config.ini language is written when the object is built and
 * again after the installer exits. Cancel stops a running download through the same EasyHttp
 * instance.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using Zenvitor.CommUtilities;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
    public class AppCustomPlugin
    {
        private static System.Collections.Generic.List<string> DidiCheckPluginsList = new System.Collections.Generic.List<string>();
        public event OnRequestingEventHandler OnRequesting;

        public event OnDownloadProgressChangedEventHandler OnDownloadProgressChanged;

        public event OnDownloadCompletedEventHandler OnDownloadCompleted;

        public event OnInstallingEventHandler OnInstalling;

        public event OnInstallCompletedEventHandler OnInstallCompleted;

        public event OnErrorEventHandler OnError;

        public string ExecFile { get; set; }

        public string Language { get; set; }

        public string Name { get; set; }

        public string PluginDownloadUrl { get; set; } = string.Empty;

        public string InstallDir { get; private set; } = string.Empty;

        public string DownloadUrl
        {
            get;
            private set;
        } = string.Empty;

        private EasyHttp m_easyHttp;

        /// <summary>
        /// The language is written right away, so a plugin that is already installed picks it up
        /// before any update.
        /// </summary>
        public AppCustomPlugin(string pluginExecFile, string language, string name)
        {
            this.ExecFile = pluginExecFile;
            this.Language = language;
            this.Name = name;
            this.ChangeLanguage();
            m_easyHttp = new EasyHttp();
        }

        public override string ToString()
        {
            return "PluginName";
        }

        /// <summary>
        /// Appends the suffix only when it is absent: "rec" becomes "rec_plugin", while
        /// "rec_plugin" is returned unchanged.
        /// </summary>
        private string GetPluginAppType(string realAppType)
        {
            if (!realAppType.EndsWith("_plugin"))
            {
                realAppType += "_plugin";
            }
            return realAppType;
        }

        public void Cancel()
        {
            this.m_easyHttp.CancelDownload();
        }

        /// <summary>
        /// OnRequesting is raised even when no URL is set; in that case nothing else happens and no
        /// error event is raised.
        /// </summary>
        public void Update()
        {
            this.OnRequesting?.Invoke(this, EventArgs.Empty);

            if (!string.IsNullOrEmpty(PluginDownloadUrl))
            {
                this.Download();
            }
        }

        private void Download()
        {
            if (string.IsNullOrEmpty(PluginDownloadUrl))
            {
                this.OnError?.Invoke(this, new Exception("Update failed! the download url is null"));
                return;
            }

            // Spaces become hyphens and the name is lower-cased, so a Name of "My Tool" gives
            // "plugin-my-tool.exe" in the AppPlugin temp folder.
            string filename = $"plugin-{Name.Replace(" ", "-").ToLower()}.exe";
            string localpath = Path.Combine(Config.GetTempDir("AppPlugin"), filename);

            // Progress and completion handlers pass on the EasyHttp sender and args unchanged.
            this.m_easyHttp.DownloadFileAsync(PluginDownloadUrl,
                (s, e) =>
                {
                    this.OnDownloadProgressChanged?.Invoke(s, e);
                },
                (s, e) =>
                {
                    // An error ends the flow here, and the installer is neither reported as
                    // downloaded nor run.
                    if (e.Error != null)
                    {
                        this.OnError?.Invoke(this, e.Error);
                    }
                    else
                    {
                        this.OnDownloadCompleted?.Invoke(s, e);
                        // Install receives the file name reported by the completion args, not
                        // localpath.
                        this.Install(e.FileName);
                    }
                }, true, localpath);
        }

        /// <summary>
        /// Writes Language into the Main section of config.ini under
        /// ApplicationData\company\product, with company and product read from ExecFile's version
        /// resource. Nothing is written when the executable or the config file is missing. Any
        /// exception is swallowed, including Path.Combine failing on a missing company or product
        /// name.
        /// </summary>
        private void ChangeLanguage()
        {
            try
            {
                if (File.Exists(ExecFile))
                {
                    FileVersionInfo versionInfo = FileVersionInfo.GetVersionInfo(ExecFile);
                    var productName = versionInfo.ProductName;
                    var companyName = versionInfo.CompanyName;
                    string configfile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), companyName, productName, "config.ini");
                    if (File.Exists(configfile))
                    {
                        Ini ini = new Ini(configfile);
                        ini.Write("Main", "Language", Language);
                    }
                }
            }
            catch (Exception ex)
            { }
        }


        private void Install(string file)
        {
            try
            {
                // Falls back to the application's startup folder when ExecFile has no directory
                // part.
                string installdir = Path.GetDirectoryName(ExecFile);
                if (string.IsNullOrEmpty(installdir))
                    installdir = Application.StartupPath;
                if (!Directory.Exists(installdir))
                {
                    CommUtilities.Native.Utils.CreateDirectory(installdir);
                }
                // InstallDir is set before OnInstalling fires, so listeners can read it.
                InstallDir = installdir;
                string fileExt = Path.GetExtension(file).Trim().ToLower();
                // OnInstalling fires for any downloaded file, but only a file whose extension is
                // .exe (trimmed and compared in lower case) is run.
                this.OnInstalling?.Invoke(this, EventArgs.Empty);
                if (fileExt == ".exe")
                {
                    try
                    {
                        // Runs the installer with /verysilent and /DIR set to the quoted install
                        // folder, then blocks until it exits.
                        Process p = new Process
                        {
                            StartInfo =
                            {
                                FileName = file,
                                Arguments = "/verysilent /DIR=\"" + installdir + "\""
                            }
                        };
                        p.Start();
                        p.WaitForExit();
                        // The constructor's call writes nothing while config.ini does not exist.
                        // Calling it again after the installer exits writes the language into a
                        // config.ini that the installation created.
                        ChangeLanguage();
                        // The completion flag is always true here; a failure to start the
                        // installer goes to OnError instead.
                        this.OnInstallCompleted?.Invoke(this, true);
                    }
                    catch (Exception ex)
                    {
                        this.OnError?.Invoke(this, ex);
                    }
                }
                // The downloaded file is deleted after the inner try, whether or not the installer
                // started. An exception earlier in the method skips the delete and goes to
                // OnError.
                CommUtilities.Native.Utils.DeleteFile(file);
            }
            catch (Exception ex)
            {
                this.OnError?.Invoke(this, ex);
            }
        }

        private delegate void CheckUpdateCompleteDelegate();

        public delegate void OnRequestingEventHandler(object s, EventArgs e);

        public delegate void OnDownloadProgressChangedEventHandler(object s, EasyHttp.ProgressChangedEventArgs e);

        public delegate void OnDownloadCompletedEventHandler(object s, EasyHttp.CompletedEventArgs e);

        public delegate void OnInstallingEventHandler(object s, EventArgs e);

        public delegate void OnInstallCompletedEventHandler(object s, bool e);

        public delegate void OnErrorEventHandler(object s, Exception e);
    }
}
