/*
 * Static file and folder utilities used for recordings: splitting paths, deleting files, reading
 * sizes, opening folders in Explorer, and keeping a default output folder. That folder is chosen
 * once, when the class is first used, from the system drive, the App flags and AppSettings. Those
 * must therefore be readable before any member of this class is touched. Several helpers catch
 * exceptions and return an empty string, 0 or false instead of throwing; some of them also log the
 * error.
 */
using Zenvitor.CommUtilities.Native;
using log4net;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;


namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    public static class FileDirectoryHelper
    {
        private static ILog log = LogManager.GetLogger(typeof(FileDirectoryHelper));

        /// <summary>
        /// Static field initializers run before this body, so defaultOutputDirectory starts as
        /// empty and the value computed here is the one kept.
        /// </summary>
        static FileDirectoryHelper()
        {
            IntializeDefaultOutputDirectory();
        }

        private static string defaultOutputDirectory = "";
        public static string DefaultOutputDirectory
        {
            get { return FileDirectoryHelper.defaultOutputDirectory; }
        }


        /// <summary>
        /// Missing files and empty paths are ignored. A delete failure, such as a locked file or a
        /// permission error, is logged rather than thrown.
        /// </summary>
        public static void TryDelFile(string filePath)
        {
            if (string.IsNullOrEmpty(filePath) || !File.Exists(filePath))
                return;
            try
            {
                File.Delete(filePath);
                log.Info("File deleted: " + filePath);
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Failed to del file: {0}, {1}.", filePath, ex.Message);
            }
        }

        /// <summary>
        /// When targetFile exists, Explorer opens its folder with the file selected and dirPath is
        /// not used. Otherwise the directory is opened if it exists, and nothing happens when
        /// neither exists.
        /// </summary>
        public static void OpenDirectory(string dirPath, string targetFile = "")
        {
            try
            {
                if (!string.IsNullOrEmpty(targetFile) && File.Exists(targetFile))
                {
                    Process.Start("explorer.exe", $" /select,\"{targetFile}\"");
                }
                else if (Directory.Exists(dirPath))
                {
                    Process.Start("explorer.exe", $"\"{dirPath}\"");
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Failed to open dir, {0}, {1}, {2}.", dirPath, targetFile, ex.Message);
            }
        }

        public static bool IsValidDir(string path)
        {
            return !string.IsNullOrEmpty(path) && System.IO.Directory.Exists(path);
        }

        /// <summary>
        /// Splits on the last backslash, or on the last slash when there is no backslash:
        /// C:\a\b.mp4 gives dir C:\a\ (separator kept) and name b.mp4. With no separator, or one at
        /// index 0, the whole input becomes the name. With a trailing separator, the whole input
        /// becomes the dir and name stays empty.
        /// </summary>
        public static void GetFileDirAndName(string fullPath, out string dir, out string name)
        {
            dir = "";
            name = "";
            if (string.IsNullOrEmpty(fullPath))
                return;
            int pos = fullPath.LastIndexOf('\\');
            if (pos == -1)
            {
                pos = fullPath.LastIndexOf('/');
            }
            if (pos == -1 || pos == 0)
            {
                name = fullPath;
                return;
            }
            if (pos == fullPath.Length - 1)
            {
                dir = fullPath;
                return;
            }
            dir = fullPath.Substring(0, pos + 1);
            name = fullPath.Substring(pos + 1);
        }

        /// <summary>
        /// Splits at the last dot: clip.tar.gz gives title clip.tar and ext gz, without the dot. A
        /// trailing dot gives an empty ext, and no dot at all makes the whole name the title.
        /// </summary>
        public static void GetFileTitleAndExt(string fileName, out string title, out string ext)
        {
            title = "";
            ext = "";
            if (string.IsNullOrEmpty(fileName))
                return;
            int pos = fileName.LastIndexOf('.');
            if (pos == -1)
            {
                title = fileName;
                return;
            }
            if (pos == fileName.Length - 1)
            {
                title = fileName.Substring(0, pos);
                return;
            }
            title = fileName.Substring(0, pos);
            ext = fileName.Substring(pos + 1);
        }

        /// <summary>
        /// Takes the name from GetFileDirAndName, then drops everything from its last dot, so
        /// C:\a\clip.v2.mp4 gives clip.v2. Every branch yields either the text before that dot or
        /// the whole name.
        /// </summary>
        public static string GetFileTitle(string fullPath)
        {
            string dir;
            string fileName;
            GetFileDirAndName(fullPath, out dir, out fileName);
            string fileTitle = "";
            if (!string.IsNullOrEmpty(fileName))
            {
                int pos = fileName.LastIndexOf('.');
                if (pos == -1)
                {
                    fileTitle = fileName;
                }
                else if (pos == fileName.Length - 1)
                {
                    fileTitle = fileName.Substring(0, pos);
                }
                else
                {
                    fileTitle = fileName.Substring(0, pos);
                }
            }
            return fileTitle;
        }

        public static string GetFileName(string fullPath)
        {
            try
            {
                if (!string.IsNullOrEmpty(fullPath))
                    return Path.GetFileName(fullPath);
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while getting file name, {0}, {1}.", fullPath, ex.Message);
            }

            return "";
        }

        public static string GetFileExt(string fullPath)
        {
            try
            {
                if (!string.IsNullOrEmpty(fullPath))
                    return Path.GetFileNameWithoutExtension(fullPath);
            }
            catch
            {
            }

            return "";
        }

        /// <summary>
        /// Returns Path.GetDirectoryName's result, which has no trailing separator. An exception
        /// from an invalid path yields an empty string.
        /// </summary>
        public static string GetPathDir(string fullPath)
        {
            try
            {
                if (!string.IsNullOrEmpty(fullPath))
                    return Path.GetDirectoryName(fullPath);
            }
            catch
            {
            }

            return "";
        }

        /// <summary>
        /// Returns 0 both for a missing file and for an empty one, so callers cannot tell the two
        /// apart from this value.
        /// </summary>
        public static long GetFileSize(string fullPath)
        {
            try
            {
                if (File.Exists(fullPath))
                {
                    FileInfo info = new FileInfo(fullPath);
                    return info.Length;
                }
            }
            catch
            {
            }

            return 0;
        }

        /// <summary>
        /// Only the first character of path is compared, case-insensitively, with the roots of
        /// ready fixed or removable drives. So D:\clips matches a ready D: drive, while network,
        /// optical and not-ready drives give false.
        /// </summary>
        public static bool DriveOfPathExist(string path)
        {
            if (string.IsNullOrEmpty(path))
                return false;
            try
            {
                DriveInfo[] drives = DriveInfo.GetDrives();
                foreach (DriveInfo driveInfo in drives)
                {
                    if (driveInfo != null && driveInfo.IsReady)
                    {
                        if (driveInfo.DriveType == DriveType.Fixed || driveInfo.DriveType == DriveType.Removable)
                        {
                            string rootPath = driveInfo.RootDirectory.FullName;
                            if (!string.IsNullOrEmpty(rootPath) && char.ToUpperInvariant(rootPath[0]) == char.ToUpperInvariant(path[0]))
                            {
                                return true;
                            }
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
        /// Returns true when the directory already exists or is created. Returns false for empty
        /// input or when creation throws.
        /// </summary>
        public static bool CreatPath(string path)
        {
            if (string.IsNullOrEmpty(path))
                return false;
            try
            {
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

        /// <summary>
        /// The key joins the full path, the byte length and the last-write time as text, then
        /// hashes the result. It therefore changes when the file is moved, resized or rewritten.
        /// The time text follows the current culture, and a missing file yields an empty string.
        /// </summary>
        public static string GetFileOnlySign(string path)
        {
            if (File.Exists(path))
            {
                //生成文件名称的md5，文件大小，以及最后一次编辑时间串联成字符串，使用md5加密作为唯一id
                FileInfo fInfo = new FileInfo(path);
                string size = fInfo.Length.ToString();
                string lastEditTime = fInfo.LastWriteTime.ToString();
                return CommUtilities.Native.Utils.MD5(path + "+" + size + "+" + lastEditTime, 32);
            }
            return "";
        }

        private static void IntializeDefaultOutputDirectory()
        {
            DriveInfo[] drives = DriveInfo.GetDrives();
            int length = Environment.SystemDirectory.Length;
            // The first three characters of the system directory form the system drive root, e.g.
            // C:\ from C:\Windows\system32.
            string systemd = Environment.SystemDirectory.Remove(3, length - 3);
            // Takes the first listed drive whose name differs from the system root, regardless of
            // its type or readiness. With drives C:\ and D:\ it becomes D:\; if the system drive
            // is the only one, it stays equal to the system root.
            foreach (DriveInfo drive in drives)
            {
                if (drive.Name != systemd)
                {
                    systemd = drive.Name;
                    break;
                }
            }

            // The App flags are checked in this order and the first true one wins. Each of these
            // branches uses the Documents folder when no other drive was found, and otherwise a
            // folder at the other drive's root.
            if (App.IsDrateVan)
            {
                if (systemd == Environment.SystemDirectory.Remove(3, length - 3))//如果备选盘为系统盘，则默认输出在"我的文档"目录下
                {
                    FileDirectoryHelper.defaultOutputDirectory = string.Format("{0}\\DrateVan\\{1}\\", Environment.GetFolderPath(Environment.SpecialFolder.Personal), "DrateVan RecExperts");
                }
                else//默认输出至非系统盘的根目录
                {
                    FileDirectoryHelper.defaultOutputDirectory = string.Format("{0}DrateVan\\{1}\\", systemd, "DrateVan RecExperts");
                }
            }
            else if (App.IsEvviria)
            {
                if (systemd == Environment.SystemDirectory.Remove(3, length - 3))//如果备选盘为系统盘，则默认输出在"我的文档"目录下
                {
                    FileDirectoryHelper.defaultOutputDirectory = string.Format("{0}\\Evviria Software\\{1}\\", Environment.GetFolderPath(Environment.SpecialFolder.Personal), "EvviriaREC");
                }
                else//默认输出至非系统盘的根目录
                {
                    FileDirectoryHelper.defaultOutputDirectory = string.Format("{0}Evviria Software\\{1}\\", systemd, "EvviriaREC");
                }
            }
            else if (App.IsVelreDex)
            {
                if (systemd == Environment.SystemDirectory.Remove(3, length - 3))//如果备选盘为系统盘，则默认输出在"我的文档"目录下
                {
                    FileDirectoryHelper.defaultOutputDirectory = string.Format("{0}\\VelreDex\\{1}\\", Environment.GetFolderPath(Environment.SpecialFolder.Personal), "VelreDex REC");
                }
                else//默认输出至非系统盘的根目录
                {
                    FileDirectoryHelper.defaultOutputDirectory = string.Format("{0}VelreDex\\{1}\\", systemd, "VelreDex RECData");
                }
            }
            else
            {
                // The final branch also treats a candidate that contains the system root as the
                // system drive. In that case it falls back to the user app data folder instead of
                // Documents.
                if (systemd == Environment.SystemDirectory.Remove(3, length - 3) || systemd.Contains(Environment.SystemDirectory.Remove(3, length - 3)))//如果备选盘为系统盘，则默认输出在用户应用数据目录下
                {
                    FileDirectoryHelper.defaultOutputDirectory = AppSettings.UserAppDataPath + "\\ApowerrecData";
                }
                else//默认输出至非系统盘的根目录
                {
                    FileDirectoryHelper.defaultOutputDirectory = string.Format("{0}{1}\\", systemd, "DormemexRECData");
                }
            }
            //初始化文件输出夹
            if (string.IsNullOrWhiteSpace(AppSettings.OutputSaveDir) || AppSettings.OutputSaveDir == FileDirectoryHelper.defaultOutputDirectory)
            {
                // This is reached only when no output folder is saved or the saved one equals this
                // default. A creation failure clears the default so the fallbacks below run.
                if (!Directory.Exists(FileDirectoryHelper.defaultOutputDirectory))
                {
                    try
                    {
                        Directory.CreateDirectory(FileDirectoryHelper.defaultOutputDirectory);
                        log.InfoFormat("Directory {0} created.", FileDirectoryHelper.defaultOutputDirectory);
                    }
                    catch (Exception ex)
                    {
                        defaultOutputDirectory = "";
                        log.ErrorFormat("Failed to create {0}, {1}.", FileDirectoryHelper.defaultOutputDirectory, ex.Message);
                    }
                }
            }

            //防止创建录制输出夹失败
            if (string.IsNullOrEmpty(FileDirectoryHelper.defaultOutputDirectory)
                && !Environment.GetFolderPath(Environment.SpecialFolder.Personal).Contains("OneDrive")
                )
            {
                //默认输出在"我的文档"目录下
                try
                {
                    // Second fallback: a folder under Documents, which is skipped when the
                    // Documents path contains the checked text. If creating it throws, the default
                    // is cleared again.
                    FileDirectoryHelper.defaultOutputDirectory = string.Format("{0}\\Zenvitor\\{1}\\", Environment.GetFolderPath(Environment.SpecialFolder.Personal), "DormemexREC");
                    Directory.CreateDirectory(FileDirectoryHelper.defaultOutputDirectory);
                    log.InfoFormat("Directory {0} created.", FileDirectoryHelper.defaultOutputDirectory);
                }
                catch (Exception ex)
                {
                    defaultOutputDirectory = "";
                    log.ErrorFormat("Failed to create {0}, {1}.", FileDirectoryHelper.defaultOutputDirectory, ex.Message);
                }
            }

            //足以应付多种情况的兜底
            if (defaultOutputDirectory == "")
            {
                // Last resort: the application's startup folder, with a trailing separator so
                // callers can append a file name directly.
                defaultOutputDirectory = System.Windows.Forms.Application.StartupPath + "\\";
            }
        }
    }
}
