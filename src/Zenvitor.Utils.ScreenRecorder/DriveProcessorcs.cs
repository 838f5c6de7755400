/*
 * Lists the drives that can be written to locally, meaning fixed and removable drives that report
 * ready. They are sorted so the drive with the most free space comes first. The drive list is read
 * once for the null check and again for the loop.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Zenvitor.Utils.ScreenRecorder
{
    public static class DriveProcessorcs
    {
        public static List<DriveInfo> GetDrivesInfoOrdered()
        {
            if (DriveInfo.GetDrives() == null)
            {
                return null;
            }

            List<DriveInfo> drives = new List<DriveInfo>();
            foreach (DriveInfo info in DriveInfo.GetDrives())
            {
                // IsReady is checked first because reading free space from a drive that is not
                // ready throws.
                if (info != null && info.IsReady)
                {
                    // Network, optical, RAM and unknown drive types are left out.
                    if (info.DriveType == DriveType.Fixed ||
                        info.DriveType == DriveType.Removable)
                    {
                        drives.Add(info);
                    }
                }
            }

            //order by free space
            drives.Sort((DriveInfo x, DriveInfo y) =>
                {
                    if (x == null || y == null)
                    {
                        throw new ArgumentNullException();
                    }

                    // Less free space sorts later, giving descending order: drives with 10 GB and
                    // 50 GB free come out as 50 GB, then 10 GB.
                    if (x.AvailableFreeSpace < y.AvailableFreeSpace)
                    {
                        return 1;
                    }
                    else if (x.AvailableFreeSpace > y.AvailableFreeSpace)
                    {
                        return -1;
                    }
                    else
                    {
                        return 0;
                    }
                }
            );

            return drives;
        }
    }
}
