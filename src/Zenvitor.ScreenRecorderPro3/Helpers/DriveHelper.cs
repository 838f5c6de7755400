/*
 * Returns the free space available to the current user on the drive that holds a path. It returns
 * 0 when the path is empty, when its root matches no listed drive, or when the lookup throws, in
 * which case the error is logged.
 */
using log4net;
using System;
using System.IO;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    internal static class DriveHelper
    {
        private static ILog log = LogManager.GetLogger(typeof(DriveHelper));



        public static long GetDriveFreeSapce(string path)
        {
            if (string.IsNullOrEmpty(path))
                return 0;

            try
            {
                // A relative path has an empty root and so matches no drive, which yields 0.
                string pathRoot = Path.GetPathRoot(path);
                DriveInfo[] driveInfos = DriveInfo.GetDrives();
                foreach (DriveInfo driveInfo in driveInfos)
                {
                    // The match ignores case, so "C:\" and "c:\" both match but a UNC
                    // root does not.
                    if (string.Equals(driveInfo.RootDirectory.FullName, pathRoot, StringComparison.OrdinalIgnoreCase))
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
