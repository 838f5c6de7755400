using System;
using System.Collections.Generic;
using System.IO;
using System.Diagnostics;
using Zenvitor.CommUtilities;

namespace Zenvitor.Utils.ScreenshotLight
{
    /// <summary>
    /// Drive helpers that only look at ready fixed or removable drives, so network, optical and
    /// unready drives are never offered.
    /// </summary>
    internal static class DriveProcessorcs
    {
        /// <summary>
        /// Returns the usable drives with the one having the most free space first. An empty list
        /// is possible when no drive qualifies.
        /// </summary>
        public static List<DriveInfo> GetDrivesInfoOrdered()
        {
            DriveInfo[] arDrive = DriveInfo.GetDrives();
            if (arDrive == null)
                    return null;

            List<DriveInfo> lstDrive = new List<DriveInfo>();
            // Drives are enumerated a second time here, so the list reflects this call and not the
            // array checked above.
            foreach (DriveInfo drive in DriveInfo.GetDrives())
            {
                if (drive != null && drive.IsReady)
                {
                    if (drive.DriveType == DriveType.Fixed || drive.DriveType == DriveType.Removable)
                        lstDrive.Add(drive);
                }
            }
            // Descending by free space: a drive with 50 GB free sorts before one with 10 GB. Equal
            // drives compare as 0, and List.Sort is not stable, so their order is not fixed.
            lstDrive.Sort((x, y)=>
                {
                    if (x == null || y == null)
                            throw new ArgumentNullException();

                    if (x.AvailableFreeSpace < y.AvailableFreeSpace)
                            return 1;
                    else if (x.AvailableFreeSpace > y.AvailableFreeSpace)
                            return -1;
                    return 0;
                });

            return lstDrive;
        }
    }

	/// <summary>
	/// Path helpers and the default output and schedule folders. Both defaults stay empty until
	/// IntializeDefaultOutputDirectory runs.
	/// </summary>
	internal static class FileDirectoryProcessor
	{
		private static  string defaultOutputDirectory = "";
		public static string DefaultOutputDirectory
        {
            get { return defaultOutputDirectory; }
        }

		private static string defaultScheduleDirectory = "";
		public static string DefaultScheduleDirectory
        {
            get { return defaultScheduleDirectory; }
        }

        /// <summary>
        /// The first read after an empty setting writes the default output folder back into
        /// AppConfig. A reader before initialisation stores an empty string.
        /// </summary>
        public static string AutoSaveDirectory
        {
            get
            {
                if (string.IsNullOrEmpty(AppConfig.OutputAutoSaveDir))
                        AppConfig.OutputAutoSaveDir = defaultOutputDirectory;
                return AppConfig.OutputAutoSaveDir;
            }
        }


		/// <summary>
		/// 打开文件夹
		/// Open specified directory
		/// </summary>
		/// <param name="dirPath">目录路径 Directory path</param>
		/// <param name="targetFile">目标文件 Target file</param>
		public static void OpenDirectory(string dirPath, string targetFile = "")
		{
			// Failures to launch Explorer are only logged, so callers never see an exception from
			// here.
			try
			{
				// An existing file is preferred so Explorer opens its folder with the file
				// selected. Otherwise the folder is opened. If neither exists, nothing happens.
				if (!string.IsNullOrEmpty(targetFile) && File.Exists(targetFile))
				{
					Process.Start("explorer.exe", string.Format(" /select,\"{0}\"", targetFile));
				}
				else if (Directory.Exists(dirPath))
				{
					Process.Start("explorer.exe", string.Format("\"{0}\"", dirPath));
				}
			}
			catch (Exception e)
			{
				Logger.ErrorFormat("Failed to open dir, {0}, {1}, {2}.", dirPath, targetFile, e.Message);
			}
		}

		/// <summary>
		/// 检查目录是否有效
		/// Check directory
		/// </summary>
		/// <param name="path">目录 The directory</param>
		/// <returns>True: 有效  False: 无效 True: OK   False: not OK</returns>
		public static bool IsValidDir(string path)
		{
			return (!string.IsNullOrEmpty(path) && Directory.Exists(path));
		}

		/// <summary>
		/// 获取文件名和目录信息
		/// Get file name and directory info
		/// </summary>
		/// <param name="fullPath">路径信息 Full path info</param>
		/// <param name="dir">目录  Directory</param>
		/// <param name="name">文件名 File name</param>
		/// <remarks>C:\abc\def\file.txt</remarks>
		public static void GetFileDirAndName(string fullPath, out string dir, out string name)
		{
            dir = name = "";
			if (string.IsNullOrEmpty(fullPath))
				return;

			int sepIndex = fullPath.LastIndexOf('\\');
			if (sepIndex == -1)
				sepIndex = fullPath.LastIndexOf('/');

			// A path with no separator, or one whose only separator is the first character, is
			// treated wholly as a name. For example "\a.txt" gives name "\a.txt" and dir "".
			if (sepIndex == -1 || sepIndex == 0)//No file name or no directory 0 begin
			{
				name = fullPath;
				return;
			}
			else if (sepIndex == fullPath.Length - 1)//End with '/' or '\', no file name
			{
				dir = fullPath;
				return;
			}
			else //Include directory and file name
			{
				// dir keeps its trailing separator: "C:\abc\def\file.txt" gives "C:\abc\def\" and
				// "file.txt".
				dir = fullPath.Substring(0, sepIndex + 1);
				name = fullPath.Substring(sepIndex + 1);
			}
		}

        /// <summary>
        /// 获取文件标题和后缀
        /// Get file title and extension
        /// </summary>
        /// <param name="fileName">文件名 File name</param>
        /// <param name="title">标题 Title</param>
        /// <param name="ext">后缀 Extention</param>
        public static void GetFileTitleAndExt(string fileName, out string title, out string ext)
        {
            title = ext = "";
            if (string.IsNullOrEmpty(fileName))
                    return;

            // The last dot is used, so "a.tar.gz" gives title "a.tar" and ext "gz". A leading dot
            // such as ".cfg" gives an empty title.
            int extPos = fileName.LastIndexOf('.');
            if (extPos == -1) //无后缀名 No extention
            {
                title = fileName;
                return;
            }

            // "file." gives title "file" and ext "".
            if (extPos == fileName.Length - 1) // 以.结束, 文件无后缀名 End with ".", no exention
            {
                title = fileName.Substring(0, extPos);
                return;
            }

            title = fileName.Substring(0, extPos);
            ext = fileName.Substring(extPos + 1);
        }

		/// <summary>
		/// 获取文件标题（无后缀的文件名）
		/// Get file title by file full path
		/// </summary>
		/// <param name="fullPath">文件完整路径信息 File full path info</param>
		/// <returns>文件无后缀名 File name without extension</returns>
		public static string GetFileTitle(string fullPath)
		{
			string dir, name;
			GetFileDirAndName(fullPath, out dir, out name);//获取文件目录信息 Get directory info of the file
			string title = "";
			if (!string.IsNullOrEmpty(name))
			{
				// This uses the same dot rule as GetFileTitleAndExt, on the name part only, so a
				// dot in a folder name is ignored.
				int extPos = name.LastIndexOf('.'); // 获取后缀点号位置 Get the position of dot of extension
				if (extPos == -1) //无后缀名 No extension
				{
					title = name;
				}
				else if (extPos == name.Length - 1) // 以.结束, 文件无后缀名 End with dot, no extension
				{
					title = name.Substring(0, extPos);
				}
				else
				{
					title = name.Substring(0, extPos);
				}
			}
			return title; //  返回文件标题 Return file title
		}

        /// <summary>
        /// 检查path对应的磁盘号是否存在
        /// Check whether drive of specified path exists
        /// </summary>
        /// <param name="path">带磁盘号信息的路径，如c:\xxx C;\xxx: Path that contains drive info</param>
        /// <returns></returns>
        public static bool DriveOfPathExist(string path)
        {
            if (string.IsNullOrEmpty(path))
                    return false;

            try
            {
                foreach (DriveInfo drive in DriveInfo.GetDrives())
                {
                    if (drive != null && drive.IsReady)
                    {
                        if (drive.DriveType == DriveType.Fixed || drive.DriveType == DriveType.Removable)
                        {
                            string rootFullPath = drive.RootDirectory.FullName; //根目录 Root directory
                            // Only the first character of the path is compared,
                            // case-insensitively, so "c:\x" matches drive C:. Any path starting
                            // with a letter of a ready drive passes, even a relative one.
                            if (!string.IsNullOrEmpty(rootFullPath) && char.ToUpperInvariant(rootFullPath[0]) == char.ToUpperInvariant(path[0])) // 判断是否和路径第一个字母一致 Check first letter of driver
                                return true;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.ErrorFormat("Error in checking drive of path exists, {0}, {1}.", path, e.Message);
            }

            return false;
        }

		/// <summary>
		/// This must run before the defaults and AutoSaveDirectory are read. The schedule folder
		/// falls back to the output folder when it cannot be created.
		/// </summary>
		public static void IntializeDefaultOutputDirectory(string dir)
		{
			defaultOutputDirectory = dir;

			// The trailing backslash makes the stored schedule directory end with a separator.
			string path = Path.Combine(defaultOutputDirectory, @"Schedule Task\"); //默认计划任务目录
			if (!Directory.Exists(path))
			{
				try
				{
					Directory.CreateDirectory(path);

                    Logger.InfoFormat("Directory {0} created.", path);
				}
				catch (Exception e)
				{
                    path = "";
					// path is already cleared here, so the log shows an empty folder name.
					Logger.ErrorFormat("Failed to create {0}, {1}.", path, e.Message);
				}
			}
			
            if (path == "")
			{
                Logger.ErrorFormat("Have to set default schedule dir to default dir, {0}.", defaultOutputDirectory);
				defaultScheduleDirectory = defaultOutputDirectory;
				return;
			}
            defaultScheduleDirectory = path;
		}
	}
}
