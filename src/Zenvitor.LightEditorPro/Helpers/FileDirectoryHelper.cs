/*
 * Static path and file utilities: splitting paths into directory, name, title and extension,
 * checking and creating directories, checking drives, reading sizes, deleting files, opening
 * Explorer and building a change-sensitive file signature. Most methods catch exceptions, log some
 * of them, and return an empty string, 0 or false instead. The default output directory is
 * computed on first read, which probes drives and may create a folder, and is then cached in a
 * static field.
 */
using log4net;
using log4net.Repository.Hierarchy;
using System;
using System.Diagnostics;
using System.IO;
using IOPath = System.IO.Path;
using System.Windows;
using System.Windows.Forms;
using Zenvitor.LightEditorPro.Properties;

namespace Zenvitor.LightEditorPro.Helpers
{
    public static class FileDirectoryHelper
    {
        private static ILog log = LogManager.GetLogger(typeof(FileDirectoryHelper));
        /// <summary>
        /// Runs after the field initializers; leaving the cached directory empty makes the first
        /// DefaultOutputDirectory read perform initialization.
        /// </summary>
        static FileDirectoryHelper()
        {
            log = LogManager.GetLogger(typeof(FileDirectoryHelper));
            defaultOutputDirectory = "";

        }
        private static string defaultOutputDirectory ;

        public  static string DefaultOutputDirectory 
        {
            get
            {
                // A successful initialization ends with a non-empty value, because it falls back
                // to the startup folder, so later reads return the cached path.
                if (string.IsNullOrEmpty(defaultOutputDirectory))
                {
                    IntializeDefaultOutputDirectory();
                }
                return defaultOutputDirectory;
            }
        }
        public static void TryDelFile(string filePath)
        {
            // Missing files are skipped silently; delete failures such as locked files or denied
            // access are logged and not rethrown.
            if (string.IsNullOrEmpty(filePath) || !File.Exists(filePath))
            {
                return;
            }
            try
            {
                File.Delete(filePath);
                log.Info("File deleted: " + filePath);
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Failed to del file: {0}, {1}.", filePath,ex.Message);
            }
        }

        public static void OpenDirectory(string dirPath, string targetFile = "")
        {
            try
            {
                // An existing target file wins and Explorer opens its folder with the file
                // selected; otherwise the folder opens only if it exists, and nothing happens when
                // neither exists.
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
            return !string.IsNullOrEmpty(path) && Directory.Exists(path);
        }

        /// <summary>
        /// parse full path into dir and name
        /// </summary>
        /// <param name="fullPath">eg. "D:\DevelopLib\readme.txt"</param>
        /// <param name="dir">eg. "D:\DevelopLib\</param>
        /// <param name="name">eg. "readme.txt"</param>
        public static void GetFileDirAndName(string fullPath, out string dir, out string name)
        {
            dir = "";
            name = "";
            if (string.IsNullOrEmpty(fullPath))
            {
                return;
            }
            // Backslash is preferred; the forward slash is searched only when there is no
            // backslash, so "a/b\c" splits at the backslash.
            var index = fullPath.LastIndexOf('\\');
            if (index == -1)
            {
                index = fullPath.LastIndexOf('/');
            }
            // No separator, or one at index 0 as in "\file", returns the whole input as name with
            // an empty dir; a trailing separator, as in "D:\Dir\", returns it all as dir with an
            // empty name.
            if (index == -1 || index == 0)  // not valid
            {
                name = fullPath;
            }
            else if (index == fullPath.Length - 1)
            {
                dir = fullPath;
            }
            else
            {
                // For "D:\DevelopLib\readme.txt" the last backslash is at 13, so dir keeps it
                // ("D:\DevelopLib\") and name is "readme.txt".
                dir = fullPath.Substring(0, index + 1);
                name = fullPath.Substring(index + 1);
            }
        }

        /// <summary>
        /// parse file name into title and extension
        /// </summary>
        /// <param name="fileName">eg. "readme.txt"</param>
        /// <param name="title">eg. "readme"</param>
        /// <param name="ext">eg. ".txt"</param>
        public static void GetFileTitleAndExt(string fileName, out string title, out string ext)
        {
            title = "";
            ext = "";
            if (string.IsNullOrEmpty(fileName))
            {
                return;
            }

            // Splits at the last dot and returns ext without it: "a.tar.gz" gives "a.tar" and
            // "gz", "name." gives title "name", ".config" gives an empty title and ext "config".
            var index = fileName.LastIndexOf('.');
            if (index == -1)  // not valid
            {
                title = fileName;
            }
            else if (index == fileName.Length - 1)
            {
                title = fileName.Substring(0, index);
            }
            else
            {
                title = fileName.Substring(0, index);
                ext = fileName.Substring(index + 1);
            }
        }

        public static string GetFileTitle(string fullPath)
        {
            string dir;
            string name;
            // Reuses the directory/name split, then drops everything from the name's last dot:
            // "D:\a\b.tar.gz" yields "b.tar", and a path ending in a separator yields "".
            GetFileDirAndName(fullPath, out dir, out name);
            string title = "";
            string ext = "";
            if (!string.IsNullOrEmpty(name))
            {
                var index = name.LastIndexOf('.');
                if (index == -1)  // not valid
                {
                    title = name;
                }
                else if (index == name.Length - 1)
                {
                    title = name.Substring(0, index);
                }
                else
                {
                    title = name.Substring(0, index);
                }
            }
            return title;            ;
        }

        public static string GetFileName(string fullPath)
        {
            if (!string.IsNullOrEmpty(fullPath))
            {
                try
                {
                    // Library exceptions, such as those for invalid path characters, are logged
                    // and turned into an empty string.
                    return Path.GetFileName(fullPath);
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error while getting file name, {0}, {1}.", fullPath, ex.Message);
                }
            }
            return "";
        }

        public static string GetFileExt(string fullPath)
        {
            if (!string.IsNullOrEmpty(fullPath))
            {
                try
                {
                    // Unlike GetFileTitleAndExt, the library result keeps the dot: "readme.txt"
                    // gives ".txt". Errors yield "" without logging.
                    return Path.GetExtension(fullPath);
                }
                catch
                {
                }
            }
            return "";
        }

        public static string GetPathDir(string fullPath)
        {
            if (!string.IsNullOrEmpty(fullPath))
            {
                try
                {
                    // For a root such as "C:\" the library returns null, which is passed through
                    // instead of the "" used for empty input or errors.
                    return Path.GetDirectoryName(fullPath);
                }
                catch
                {
                }
            }
            return "";
        }

        public static long GetFileSize(string fullPath)
        {
            try
            {
                // A missing file, an error and an empty file all return 0, so callers cannot tell
                // them apart.
                if (File.Exists(fullPath))
                {
                    return new FileInfo(fullPath).Length;
                }
            }
            catch
            {
            }
            return 0;
        }

        public static bool DriveOfPathExist(string path)
        {
            if (string.IsNullOrEmpty(path))
            {
                return false;
            }
            try
            {
                var drives = DriveInfo.GetDrives();
                foreach (var drive in drives)
                {
                    if (drive == null)
                    {
                        continue;
                    }
                    // Only ready fixed or removable drives are compared, so network shares and
                    // optical drives never match.
                    if (!drive.IsReady)
                    {
                        continue;
                    }
                    if (!(drive.DriveType == DriveType.Fixed || drive.DriveType == DriveType.Removable))
                    {
                        continue;
                    }
                    var driveRootDir = drive.RootDirectory.FullName;
                    if (!string.IsNullOrEmpty(driveRootDir))
                    {
                        // Only the first character is compared, case-sensitively: "D:\Data"
                        // matches root "D:\" while "d:\data" does not.
                        if (driveRootDir[0] == path[0])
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

        public static bool CreatPath(string path)
        {
            if (string.IsNullOrEmpty(path))
            {
                return false;
            }
            try
            {
                // True when the directory already existed or was created, parents included; false
                // for empty input or a failed creation.
                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in CreatPath, {0}, {1}.", path, ex.Message);
                return false;
            }
            return true;
        }
        public static string GetFileOnlySign(string path)
        {
            if (File.Exists(path))
            {
                // The path text as given, the byte length and the local last-write time are joined
                // with "+" before hashing, so moving, resizing or rewriting the file changes the
                // result; a missing file gives "".
                FileInfo finfo = new FileInfo(path);
                string size = finfo.Length.ToString();
                string modify = finfo.LastWriteTime.ToString();
                string md5 = CommUtilities.Native.Utils.MD5(path + "+" + size + "+" + modify, 32);
                return md5;
            }
            else
            {
                return "";
            }
        }
        private static void IntializeDefaultOutputDirectory()
        {
            DriveInfo[] drives = DriveInfo.GetDrives();
            // A system directory such as "C:\Windows\system32" is cut to its first three
            // characters, "C:\", the same form as DriveInfo.Name.
            int length = Environment.SystemDirectory.Length;
            string drive = Environment.SystemDirectory.Remove(3, length - 3);
            // Takes the first enumerated drive whose name differs from the system drive, whatever
            // its type or readiness.
            foreach (DriveInfo dInfo in drives)
            {
                if (dInfo.Name != drive)
                {
                    drive = dInfo.Name;
                    break;
                }
            }
            // Still equal means no other drive exists, so output goes under Documents; with drives
            // C:\ and D:\ it becomes "D:\" plus the fixed folder name.
            if (drive == Environment.SystemDirectory.Remove(3, length - 3))
            {
                defaultOutputDirectory = string.Format("{0}\\Zenvitor\\{1}\\", Environment.GetFolderPath(Environment.SpecialFolder.Personal),"DormemexREC");
            }
            else
            {
                defaultOutputDirectory = string.Format("{0}{1}\\", drive,"DormemexREC");        // 如：输出到D:\DormemexREC\文件夹
            }
            if (!Directory.Exists(defaultOutputDirectory))
            {
                try
                {

                    Directory.CreateDirectory(defaultOutputDirectory);
                    log.InfoFormat("Directory {0} created.", defaultOutputDirectory);
                }
                catch (Exception ex)
                {
                    // Clearing the value lets the check below substitute the application's startup
                    // folder.
                    defaultOutputDirectory = "";
                    log.ErrorFormat("Failed to create {0}, {1}.", defaultOutputDirectory, ex.Message);
                }
            }
            if (defaultOutputDirectory == "")
            {
                defaultOutputDirectory = System.Windows.Forms.Application.StartupPath + "\\";            // 如果此目录创建失败，则暂时输出到软件安装目录下；软件安装在C盘则可能会有访问缺陷
            }
        }

    }
}
