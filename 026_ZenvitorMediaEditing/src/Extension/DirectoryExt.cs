using System;
using System.IO;
using System.Collections.Generic;

namespace Zenvitor.Media.Editing.Extension
{
    public static class DirectoryExt
    {
        public static void Move(string strSrcDir, string strDestDir)
        {
            if (Directory.Exists(strSrcDir))
            {
                // The source is deleted even if some files failed to copy, since Copy logs errors
                // and does not report them.
                Copy(strSrcDir, strDestDir);
                try
                {
                    Directory.Delete(strSrcDir, true);
                }
                catch (Exception exp)
                {
                    Log.Error("DirectoryExt->Move:" + exp.ToString());
                }
            }
        }

        public static void Copy(string strSrcDir, string strDestDir)
        {
            try
            {
                Copy(new DirectoryInfo(strSrcDir), new DirectoryInfo(strDestDir));
            }
            catch (Exception exp)
            {
                Log.Error("DirectoryExt->Copy:" + exp.ToString());
            }
        }

        public static void Copy(this DirectoryInfo diSrcDir, DirectoryInfo diDestDir)
        {
            try
            {
                if (!diSrcDir.Exists) return;

                if (!diDestDir.Exists) diDestDir.Create();

                // Existing files with the same name in the destination are overwritten.
                diSrcDir.EnumerateFiles().ForEach(info => info.CopyTo(Path.Combine(diDestDir.FullName, info.Name), true));
            }
            catch (Exception exp)
            {
                Log.Error("DirectoryExt->Copy:" + exp.ToString());
            }
            // Subfolders are copied even when the file copy above failed, because this line sits
            // outside the try. A source that does not exist throws here, which only the string
            // overload's catch absorbs.
            diSrcDir.EnumerateDirectories().ForEach(info => Copy(info, new DirectoryInfo(Path.Combine(diDestDir.FullName, info.Name))));
        }

    }
}
