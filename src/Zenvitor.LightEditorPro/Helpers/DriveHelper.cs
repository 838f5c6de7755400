/*
 * Reports the free bytes available to the current user on the drive that holds a path; an empty
 * path, an unmatched root or a thrown error all yield 0.
 */
using log4net;
using System;
using System.IO;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class DriveHelper
    {
        private static ILog log = LogManager.GetLogger(typeof(DriveHelper));

        public static long GetDriveFreeSapce(string path)
        {
            if (string.IsNullOrEmpty(path))
            {
                return 0;
            }
            try
            {
                // For "D:\Work\a.txt" the root "D:\" matches drive D: case-insensitively, while a
                // relative path gives a root that no drive has.
                var rootPath = Path.GetPathRoot(path);
                var driveInfos = DriveInfo.GetDrives();
                foreach (var driveInfo in driveInfos)
                {
                    if (string.Equals(driveInfo.RootDirectory.FullName, rootPath, StringComparison.OrdinalIgnoreCase))
                    {
                        return driveInfo.AvailableFreeSpace;
                    }
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while getting drive free sapce for {0}: {1}.", path, ex.Message);
            }
            return 0;
        }
    }
}
