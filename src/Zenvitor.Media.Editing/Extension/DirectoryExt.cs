/*
 * Copies or moves a directory tree, logging errors instead of throwing. Move calls the string
 * Copy, which wraps the recursive DirectoryInfo Copy; that copies each directory's files, then
 * recurses into its subdirectories and merges their results into one success flag.
 */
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
                // The source is deleted only after every file has been copied; a copy error
                // is logged and the source is kept.
                if (!Copy(strSrcDir, strDestDir)) return;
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

        public static bool Copy(string strSrcDir, string strDestDir)
        {
            try
            {
                return Copy(new DirectoryInfo(strSrcDir), new DirectoryInfo(strDestDir));
            }
            catch (Exception exp)
            {
                Log.Error("DirectoryExt->Copy:" + exp.ToString());
                return false;
            }
        }

        /// <summary>
        /// A missing source counts as success. Files overwrite same-named destination files; a
        /// failure skips that level's remaining files and makes the result false, but
        /// subdirectories are still copied.
        /// </summary>
        public static bool Copy(this DirectoryInfo diSrcDir, DirectoryInfo diDestDir)
        {
            var copied = true;
            try
            {
                if (!diSrcDir.Exists) return true;

                if (!diDestDir.Exists) diDestDir.Create();

                diSrcDir.EnumerateFiles().ForEach(info => info.CopyTo(Path.Combine(diDestDir.FullName, info.Name), true));
            }
            catch (Exception exp)
            {
                Log.Error("DirectoryExt->Copy:" + exp.ToString());
                copied = false;
            }
            // The &= on bool does not short-circuit, so every subdirectory is copied even after an
            // earlier failure.
            diSrcDir.EnumerateDirectories().ForEach(info => copied &= Copy(info, new DirectoryInfo(Path.Combine(diDestDir.FullName, info.Name))));
            return copied;
        }

    }
}
