/*
 * Works out and creates the recorder's default output and temp folders, and offers static helpers
 * that split paths, check drives and show folders in Windows Explorer. The static constructor
 * resolves both default folders once. The two read-only properties then return those stored
 * strings. Path splitting works on the string alone and never touches the disk, while the Explorer
 * and drive helpers catch and log their failures.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

using log4net;

namespace Zenvitor.Utils.ScreenRecorder
{
    public class FileDirectoryProcessor
    {
        static readonly string RecTempFolderName = "Zenvitor Screen Recorder Temp";

        /// <summary>
        /// C# runs static field initialisers before the static constructor body, so this logger
        /// already exists when the initialise methods below log through it.
        /// </summary>
        static ILog log = LogManager.GetLogger(typeof(FileDirectoryProcessor));

        /// <summary>
        /// Runs once, before any static member is first used, so both default directories are
        /// resolved before either property can be read.
        /// </summary>
        static FileDirectoryProcessor()
        {
            IntializeDefaultOutputDirectory();
            InitializeDefaultTempDirecotry();
        }

        private FileDirectoryProcessor()
        {

        }

        /// <summary>
        /// Empty only until the static constructor runs; after that it holds the Documents
        /// recording folder or the startup path with a trailing backslash.
        /// </summary>
        static string defaultOutputDirectory = "";
        public static string DefaultOutputDirectory
        {
            get { return defaultOutputDirectory; }
        }

        /// <summary>
        /// Stays empty if GetDefaultTempDir throws before a path is assigned.
        /// </summary>
        static string defaultTempDirectory = "";
        public static string DefaultTempDirectory
        {
            get { return defaultTempDirectory; }
        }

        /// <summary>
        /// An existing target file wins, and Explorer opens its folder with that file selected
        /// through the /select switch. Otherwise the folder is opened if it exists, and if neither
        /// exists nothing happens.
        /// </summary>
        public static void OpenDirectory(string dirPath, string targetFile = "")
        {
            try
            {
                if (!string.IsNullOrEmpty(targetFile) && File.Exists(targetFile))
                {
                    System.Diagnostics.Process.Start("explorer.exe", string.Format(" /select,\"{0}\"", targetFile));
                }
                else if (Directory.Exists(dirPath))
                {
                    System.Diagnostics.Process.Start("explorer.exe", string.Format("\"{0}\"", dirPath));
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Failed to open dir, {0}, {1}, {2}.", dirPath, targetFile, ex.Message);
            }
        }

        public static bool IsValidDir(string path)
        {
            return (!string.IsNullOrEmpty(path)) && Directory.Exists(path);
        }

        /// <summary>
        /// Splits at the last backslash, or at the last forward slash if there is none, and dir
        /// keeps the separator. For example C:\rec\a.mp4 gives dir C:\rec\ and name a.mp4, while
        /// C:\rec\ is all dir.
        /// </summary>
        public static void GetFileDirAndName(string fullPath, out string dir, out string name)
        {
            dir = "";
            name = "";

            if (string.IsNullOrEmpty(fullPath))
            {
                return;
            }

            int index = fullPath.LastIndexOf('\\');
            if (index == -1)
            {
                //windows path is not found, try the unix format '/'
                index = fullPath.LastIndexOf('/');
            }
            // A separator at index 0 counts as no separator, so \a.mp4 becomes the name with its
            // leading slash kept.
            if (index == -1 || index == 0)
            {
                //unix path or windows path is not found
                //set the whole path as name
                name = fullPath;
                return;
            }

            if (index == fullPath.Length - 1)
            {
                //only a dir
                dir = fullPath;
                return;
            }

            dir = fullPath.Substring(0, index + 1);
            name = fullPath.Substring(index + 1);
        }

        /// <summary>
        /// Splits at the last dot, so a.b.mp4 gives title a.b and ext mp4, and clip. gives title
        /// clip. A name with no dot is all title, and .cfg gives an empty title with ext cfg.
        /// </summary>
        public static void GetFileTitleAndExt(string fileName, out string title, out string ext)
        {
            title = "";
            ext = "";
            if (string.IsNullOrEmpty(fileName))
            {
                return;
            }

            int index = fileName.LastIndexOf('.');
            if (index == -1)
            {
                //No dot found, set the fileName as title
                title = fileName;
                return;
            }

            if (index == fileName.Length - 1)
            {
                //Dot is only found at the end of string
                title = fileName.Substring(0, index);
                return;
            }

            title = fileName.Substring(0, index);
            ext = fileName.Substring(index + 1);
        }

        /// <summary>
        /// Takes the name part from GetFileDirAndName and cuts it at the last dot, as
        /// GetFileTitleAndExt does, so a path ending in a separator yields an empty title.
        /// </summary>
        public static string GetFileTitle(string fullPath)
        {
            string fileName, dir;
            GetFileDirAndName(fullPath, out dir, out fileName);

            string title = "";
            if (!string.IsNullOrEmpty(fileName))
            {
                int index = fileName.LastIndexOf('.');
                if (index == -1)
                {
                    //No dot found, set the fileName as title
                    title = fileName;
                }
                else if (index == fileName.Length - 1)
                {
                    //Dot is only found at the end of string
                    title = fileName.Substring(0, index);
                }
                else
                {
                    title = fileName.Substring(0, index);
                }
            }

            return title;
        }

        /// <summary>
        /// True when a ready fixed or removable drive's root starts with the same character as
        /// path. Other drive types are skipped, so paths on them give false, and an exception
        /// during enumeration is logged and also gives false.
        /// </summary>
        public static bool DriveOfPathExist(string path)
        {
            if (string.IsNullOrEmpty(path))
            {
                return false;
            }

            try
            {
                DriveInfo[] allDrives = DriveInfo.GetDrives();
                foreach (DriveInfo drive in allDrives)
                {
                    //To reduce time, we only check the fixed and removable drives
                    if (drive != null && drive.IsReady && (drive.DriveType == DriveType.Fixed || drive.DriveType == DriveType.Removable))
                    {
                        string fullpath = drive.RootDirectory.FullName;

                        if (!string.IsNullOrEmpty(fullpath) && fullpath[0] == path[0])
                        {
                            return true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in checking drive of path exists, {0}, {1}.", path, ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Uses Documents\CompanyName\ProductName\Recording and creates it if needed. If creation
        /// fails, the path is cleared and the startup folder with a trailing backslash is used
        /// instead.
        /// </summary>
        private static void IntializeDefaultOutputDirectory()
        {
            string myDocumentDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);

            defaultOutputDirectory = Path.Combine(myDocumentDir, Application.CompanyName, Application.ProductName, "Recording");
            if (!Directory.Exists(defaultOutputDirectory))
            {
                try
                {
                    Directory.CreateDirectory(defaultOutputDirectory);
                    log.InfoFormat("Directory {0} created.", defaultOutputDirectory);
                }
                catch (System.Exception ex)
                {
                    log.ErrorFormat("Failed to create {0}, {1}.", defaultOutputDirectory, ex.Message);
                    defaultOutputDirectory = "";
                }
            }

            if (defaultOutputDirectory == "")
            {
                defaultOutputDirectory = Application.StartupPath + "\\";
            }
        }

        /// <summary>
        /// If only CreateDirectory fails, the field keeps the resolved path even though that folder
        /// may not exist.
        /// </summary>
        private static void InitializeDefaultTempDirecotry()
        {
            try
            {
                defaultTempDirectory = GetDefaultTempDir();
                if (!Directory.Exists(defaultTempDirectory))
                {
                    Directory.CreateDirectory(defaultTempDirectory);
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in creating temp dir, {0}, {1}.", defaultTempDirectory, ex.Message);
            }
        }
        /// <summary>
        /// Walks the drives in the order DriveProcessorcs returns them. The first drive whose
        /// letter matches the system temp path ends the walk with a folder under the system temp
        /// path. Any earlier drive gets a folder at its root, used if it exists or can be created,
        /// and a drive that fails creation is logged and skipped. A null or exhausted list falls
        /// back to the system temp path.
        /// </summary>
        private static string GetDefaultTempDir()
        {
            string sysTempDir = Path.GetTempPath();

            List<DriveInfo> diList = DriveProcessorcs.GetDrivesInfoOrdered();
            if (diList == null)
            {
                log.Warn("None avaliable driver info got, using system temp.");
                return Path.Combine(sysTempDir, RecTempFolderName);
            }

            foreach (DriveInfo driveInfo in diList)
            {
                if (driveInfo == null)
                {
                    continue;
                }

                if (!string.IsNullOrEmpty(driveInfo.Name) && !string.IsNullOrEmpty(sysTempDir)
                    && driveInfo.Name[0] == sysTempDir[0])
                {
                    //On the system drive, use the system temp dir
                    return Path.Combine(sysTempDir, RecTempFolderName);
                }

                string tempDir = Path.Combine(driveInfo.RootDirectory.FullName, RecTempFolderName);
                if (Directory.Exists(tempDir))
                {
                    return tempDir;
                }
                else
                {
                    try
                    {
                        Directory.CreateDirectory(tempDir);
                        return tempDir;
                    }
                    catch (Exception ex)
                    {
                        log.InfoFormat("Can't create dir on {0}, {1}.", driveInfo.Name, ex.Message);
                    }
                }
            }

            log.Info("None writable drive found, using system temp dir.");
            return Path.Combine(sysTempDir, RecTempFolderName);
        }
    }
}
