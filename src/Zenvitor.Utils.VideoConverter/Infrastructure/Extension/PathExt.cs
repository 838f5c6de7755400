using System.Runtime.InteropServices;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using System;
using System.IO;
using System.Linq;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    /// <summary>
    /// Path extension method.
    /// </summary>
    public static class PathExt
    {
        #region Delete or SendToRecycleBin

        /// <summary>
        /// Deletes a file by path.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <param name="flags">The control flags.</param>
        /// <returns>The value that indicates whether to delete successfully.</returns>
        [CLSCompliant(false)]
        public static bool DeleteFile(string path, NativeMethods.FileOperationFlags flags = 0)
        {
            // A missing file counts as already deleted, so true is returned without calling the
            // shell.
            if (!File.Exists(path))
            {
                return true;
            }

            try
            {
                // SHFileOperation reads pFrom as a list of paths, each ended by a null character,
                // with one more null closing the list. Without the second terminator it would read
                // past the end of the string.
                var fileop = new NativeMethods.SHFILEOPSTRUCT
                {
                    wFunc = NativeMethods.FileOperationType.FO_DELETE,
                    pFrom = path + '\0' + '\0',
                    fFlags = flags
                };
                // SHFileOperation returns zero on success. Any other code, or an exception from
                // the call, is reported as false.
                return NativeMethods.SHFileOperation(ref fileop) == 0;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Send a file to the recycle bin.
        /// Options to show progress bar, prompt for conrfirmation,
        /// or just do it. 
        /// </summary>
        /// <param name="path">The path.</param>
        /// <param name="flags">The control flags.</param>
        /// <returns>The value that indicates whether to delete successfully.</returns>
        [CLSCompliant(false)]
        public static bool SendToRecycleBin(string path, NativeMethods.FileOperationFlags flags = 0)
        {
            // FOF_ALLOWUNDO is what turns the delete into a move to the recycle bin. The caller's
            // flags are added on top of it.
            return DeleteFile(path, NativeMethods.FileOperationFlags.FOF_ALLOWUNDO | flags);
        }

        /// <summary>
        /// Send a file to the recycle bin, with no confirmation but a warning if it would be deleted permanently.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <returns>The value that indicates whether to delete successfully.</returns>
        public static bool SendToRecycleBinWarning(string path)
        {
            return SendToRecycleBin(path, NativeMethods.FileOperationFlags.FOF_NOCONFIRMATION | NativeMethods.FileOperationFlags.FOF_WANTNUKEWARNING);
        }

        /// <summary>
        /// Send a file to the recycle bin, with no prompting to the user and no error.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <returns>The value that indicates whether to delete successfully.</returns>
        public static bool SendToRecycleBinSilent(string path)
        {
            return SendToRecycleBin(path, NativeMethods.FileOperationFlags.FOF_SILENT | NativeMethods.FileOperationFlags.FOF_NOCONFIRMATION | NativeMethods.FileOperationFlags.FOF_NOERRORUI);
        }

        /// <summary>
        /// Deletes a file permanently, with no prompting to the user and no error.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <returns>The value that indicates whether to delete successfully.</returns>
        public static bool DeleteCompletelySilent(string path)
        {
            // Without FOF_ALLOWUNDO the file is removed permanently, not recycled.
            return DeleteFile(path, NativeMethods.FileOperationFlags.FOF_SILENT | NativeMethods.FileOperationFlags.FOF_NOCONFIRMATION | NativeMethods.FileOperationFlags.FOF_NOERRORUI);
        }
        #endregion

        /// <summary>
        /// Converts to explorer exe argument string
        /// </summary>
        /// <param name="str">The path string.</param>
        /// <param name="select">Whether to select the file or directory that the specified in the <paramref name="str"/>.</param>
        /// <returns>A string that is used to pass to explorer exe process.</returns>
        public static string ToExplorerParameter(this string str, bool select = false)
        {
            // /select,"path" ensures that Windows Explorer opens a window with the parent folder in view and the specified file highlighted. 
            return string.Format("{2}{0}{1}{0}", '"', str, select ? "/select," : string.Empty);
        }

        /// <summary>
        /// Opens the folder with the specified directory or file selected.
        /// </summary>
        /// <param name="folderOrFile">The folder or file to open.</param>
        /// <param name="filesToSelect">The files in the current folder to select if the specified <paramref name="folderOrFile" /> is a directory.</param>
        public static void OpenFolderAndSelectFiles(this string folderOrFile, params string[] filesToSelect)
        {
            // Nothing happens when the path names neither an existing folder nor an existing file.
            if (Directory.Exists(folderOrFile) || File.Exists(folderOrFile))
            {
                // ILCreateFromPath allocates an item ID list that must be freed with
                // FreeCoTaskMem. The finally blocks below free the folder's list and each selected
                // file's list, even when a shell call throws.
                var nativeFile = NativeMethods.ILCreateFromPath(folderOrFile);
                try
                {
                    if (Directory.Exists(folderOrFile))
                    {
                        // Names in filesToSelect that do not exist are dropped before any item ID
                        // list is built for them.
                        var nativeFiles = filesToSelect
                            .Where(File.Exists)
                            .Select(NativeMethods.ILCreateFromPath).ToArray();
                        try
                        {
                            // When no listed file exists, the folder itself is passed as the only
                            // item.
                            if (nativeFiles.Length == 0)
                            {
                                NativeMethods.SHOpenFolderAndSelectItems(nativeFile, 1U, new[] { nativeFile }, NativeMethods.OpenFolderAndSelectItems.None);
                            }
                            else
                            {
                                NativeMethods.SHOpenFolderAndSelectItems(nativeFile, (uint)nativeFiles.Length, nativeFiles, NativeMethods.OpenFolderAndSelectItems.None);
                            }
                        }
                        finally
                        {
                            nativeFiles.ForEach(item => Marshal.FreeCoTaskMem(item));
                        }
                    }
                    else if (File.Exists(folderOrFile))
                    {
                        // A count of zero with a null array makes the shell open the parent folder
                        // with this file selected.
                        NativeMethods.SHOpenFolderAndSelectItems(nativeFile, 0U, null, NativeMethods.OpenFolderAndSelectItems.None);
                    }
                }
                catch
                {
                }
                finally
                {
                    // Shell errors are swallowed above, so this method never throws once the path
                    // exists.
                    Marshal.FreeCoTaskMem(nativeFile);
                }
            }
        }

        /// <summary>
        /// Gets the valid path.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <param name="existsPaths">The exists paths.</param>
        /// <returns>A <see cref="string"/> value that indicates the path which is valid.</returns>
        public static string GetValidPath(this string path, string[] existsPaths = null)
        {
            // The whole path is cleaned first, then split into directory and file name for the
            // overload below.
            path = path.GetValidPathname();

            return Path.GetDirectoryName(path).GetValidPath(Path.GetFileName(path), existsPaths);
        }

        /// <summary>
        /// Gets the valid path.
        /// </summary>
        /// <param name="dir">The dir.</param>
        /// <param name="name">The name.</param>
        /// <param name="existsPaths">The exists paths.</param>
        /// <returns>A <see cref="string"/> value that indicates the path which is valid.</returns>
        public static string GetValidPath(this string dir, string name, string[] existsPaths = null)
        {
            name = name.GetValidPathname();

            // The name is split into base and extension. For example, "clip.mp4" becomes "clip"
            // and ".mp4".
            return dir.GetValidPath(Path.GetFileNameWithoutExtension(name), Path.GetExtension(name), existsPaths);
        }

        /// <summary>
        /// Gets the valid path.
        /// </summary>
        /// <param name="dir">The dir.</param>
        /// <param name="name">The name.</param>
        /// <param name="ext">The ext. It should start with '.' character.</param>
        /// <param name="existsPaths">The exists paths.</param>
        /// <returns>A <see cref="string"/> value that indicates the path which is valid.</returns>
        public static string GetValidPath(this string dir, string name, string ext, string[] existsPaths = null)
        {
            try
            {
                dir = dir.GetValidPathname();
                name = name.GetValidPathname();
                ext = ext.GetValidPathname();

                // An extension given as "mp4" becomes ".mp4", so it can be compared with
                // Path.GetExtension below.
                if (!string.IsNullOrEmpty(ext))
                {
                    ext = ext.Trim();

                    // ext should be somethings like ".mp4" or empty.
                    if (!ext.StartsWith(".")) ext = "." + ext;
                }

                // file name should not be "test.mp4.mp4".
                if (Path.HasExtension(name) && string.Equals(Path.GetExtension(name), ext, StringComparison.OrdinalIgnoreCase))
                    name = Path.GetFileNameWithoutExtension(name);

                var fullPath = Path.Combine(dir, string.Format("{0}{1}", name, ext));
                var number = 0;
                // If "clip.mp4" is taken, this tries "clip (1).mp4", then "clip (2).mp4", and so
                // on, until a name is free both on disk and in existsPaths.
                while (number++ < int.MaxValue)
                {
                    // existsPaths lets callers reserve names that are planned but not yet written.
                    // Contains compares ordinally and case-sensitively, so entries must match the
                    // exact form built here.
                    if (!File.Exists(fullPath) && (existsPaths == null || !existsPaths.Contains(fullPath))) break;
                    fullPath = Path.Combine(dir, string.Format("{0} ({2}){1}", name, ext, number));
                }

                return fullPath;
            }
            catch (Exception)
            {
                // On any failure the unnumbered path is returned, so a path is always produced
                // even though it may already exist.
                return Path.Combine(dir, string.Format("{0}{1}", name, ext));
            }
        }

        /// <summary>
        /// Gets the valid pathname.
        /// </summary>
        /// <param name="str">The string.</param>
        /// <returns>A <see cref="string"/> value that indicates the valid pathname.</returns>
        public static string GetValidPathname(this string str)
        {
            try
            {
                if (string.IsNullOrEmpty(str)) return string.Empty;
                str = str.Trim();
                if (string.IsNullOrEmpty(str)) return string.Empty;
                // Forward slashes become backslashes so that the splitting below sees only one
                // separator kind.
                str = str.Replace('/', Path.DirectorySeparatorChar);
                var volume = str.Split(Path.VolumeSeparatorChar)[0] + Path.VolumeSeparatorChar;
                // The volume is kept only when the string starts with a volume and a separator,
                // such as "C:\". Any other ':' is then treated as an invalid file name character.
                volume = str.StartsWith(volume + Path.DirectorySeparatorChar) ? volume : string.Empty;
                var path = str.RelativeTo(volume);
                volume = string.IsNullOrEmpty(volume) ? string.Empty : volume;
                // Each segment has invalid file name characters replaced by "_". For example,
                // "C:\a?b\c" gives "C:\a_b\c", and "clip:1.mp4" gives "clip_1.mp4".
                path = string.IsNullOrEmpty(path) ? string.Empty :
                    string.Join(new string(Path.DirectorySeparatorChar, 1),
                    path.Split(Path.DirectorySeparatorChar)
                        .Select(s => string.Join("_", s.Split(Path.GetInvalidFileNameChars()))).ToArray());
                str = string.IsNullOrEmpty(volume) ? path : volume + Path.DirectorySeparatorChar + path;
            }
            catch (Exception)
            {
            }

            // If an exception occurs, the string is returned as far as it was cleaned at that
            // point.
            return str;
        }


        /// <summary>
        /// Gets a temporary file path with the no file extension.
        /// </summary>
        /// <returns>A <see cref="string"/> value that indicates a temporary file path.</returns>
        public static string GetTempFilePath()
        {
            return GetTempFilePath(null);
        }

        /// <summary>
        /// Gets a temporary file path.
        /// </summary>
        /// <param name="ext">The file ext.</param>
        /// <returns>A <see cref="string"/> value that indicates a temporary file path.</returns>
        public static string GetTempFilePath(this string ext)
        {
            string path;
            do
            {
                // The "N" format writes the GUID as 32 hex digits without dashes. A null or empty
                // ext gives ".tmp", and "mp4" gains a leading dot. The loop retries only when the
                // name already exists as a file or folder. The file is not created here.
                path = Path.Combine(Path.GetTempPath(), string.Format("tmp{0:N}{1}", Guid.NewGuid(), string.IsNullOrEmpty(ext) ? ".tmp" : (ext.StartsWith(".") ? ext : ("." + ext))));
            } while (File.Exists(path) || Directory.Exists(path));

            return path;
        }

        /// <summary>
        /// Calculates the relative path of two directories.
        /// </summary>
        /// <param name="strSrc">The directory takes as a base directory.</param>
        /// <param name="strDest">The directory that does what this method must do.</param>
        /// <param name="separator">The separator.</param>
        /// <returns>Calculates the relative path of two directories</returns>
        /// <remarks>See http://stackoverflow.com/questions/2281531/how-can-i-compare-directory-paths-in-c </remarks>
        public static string RelativeTo(this string strSrc, string strDest, string separator = "\\")
        {
            // An empty destination returns the source unchanged, and a null source becomes the
            // empty string.
            if (string.IsNullOrEmpty(strDest))
            {
                return strSrc ?? string.Empty;
            }

            // Both paths are split on either slash kind, and empty segments are dropped.
            var arrSrc = strSrc.Split("\\/".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
            var arrDest = strDest.Split("\\/".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            for (var i = 0; i < Math.Min(arrSrc.Length, arrDest.Length); i++)
            {
                // Segments equal at the same index, ignoring case, are blanked on both sides, up to
                // the first that differs.
                if (string.Equals(arrSrc[i], arrDest[i], StringComparison.OrdinalIgnoreCase))
                {
                    arrSrc[i] = arrDest[i] = null;
                }
                else
                {
                    break;
                }
            }

            // Rejoining and splitting again removes the blanked segments.
            arrSrc = string.Join("\\", arrSrc).Split("\\".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
            arrDest = string.Join("\\", arrDest).Split("\\".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            // One ".." is written for each remaining destination segment, followed by the
            // remaining source segments. For example, source "C:\a\b\c" and destination "C:\a\d"
            // give "..\b\c".
            return string.Join(separator, Enumerable.Repeat("..", arrDest.Length).Concat(arrSrc));
        }
    }
}
