/*
 * Shell helpers for the recorder: recycling a file or folder, opening a local path or a web
 * address, and showing items in Explorer. OpenWebUrl looks for the browser command in three
 * registry places in turn. It splits that command with the private CommandLineToArgs, Split and
 * TrimMatchingQuotes helpers, puts the quoted address into the argument text and starts the
 * program. OpenFolderAndSelectFiles turns paths into shell item ID lists with ILCreateFromPath,
 * hands them to SHOpenFolderAndSelectItems, and frees each list it created in finally blocks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using System.Runtime.InteropServices;
using Zenvitor.CommUtilities;
using Microsoft.Win32;

namespace Zenvitor.Utils.ScreenRecorder
{
    public static class FileManager
    {
        /// <summary>
        /// Flag values for the dwFlags argument of SHOpenFolderAndSelectItems; only None is passed
        /// here.
        /// </summary>
        [Flags]
        private enum OpenFolderAndSelectItems : uint
        {
            None = 0,
            Edit = 1,
            OpenDesktop = 2
        }

        /// <summary>
        /// With PreserveSig false, a failing HRESULT from the shell call is thrown as an exception
        /// instead of being returned.
        /// </summary>
        [DllImport("shell32.dll", PreserveSig = false)]
        private static extern void SHOpenFolderAndSelectItems(IntPtr pidlFolder, uint cidl, [In, MarshalAs(UnmanagedType.LPArray)] IntPtr[] apidl, OpenFolderAndSelectItems dwFlags);

        /// <summary>
        /// Returns a shell-allocated item ID list; callers here release it with
        /// Marshal.FreeCoTaskMem.
        /// </summary>
        [DllImport("shell32.dll", CharSet = CharSet.Unicode)]
        private static extern IntPtr ILCreateFromPath([MarshalAs(UnmanagedType.LPWStr)] string pszPath);

        /// <summary>
        /// A file is checked before a folder, and a path that is neither is ignored without error.
        /// </summary>
        public static void RemoveFileToRecycleBin(string path)
        {
            if (System.IO.File.Exists(path))
            {
                Zenvitor.CommUtilities.Utils.SendFileToRecycleBin(path);
            }
            else if (System.IO.Directory.Exists(path))
            {
                Zenvitor.CommUtilities.Utils.SendDirToRecycleBin(path);
            }
        }

        /// <summary>
        /// Null or empty input does nothing, and any exception from starting the process is
        /// swallowed, so a bad path fails silently.
        /// </summary>
        public static void OpenLocalUrl(String url)
        {
            if (!string.IsNullOrEmpty(url))
            {
                try
                {
                    Process.Start(url);
                }
                catch
                {

                }
            }
        }

        /// <summary>
        /// Exceptions from the registry reads are caught, but those from the final Process.Start
        /// calls are not.
        /// </summary>
        public static void OpenWebUrl(this string url)
        {
            if (string.IsNullOrEmpty(url))
                return;

            // One pair of surrounding quotes is removed before one pair is added, so an address
            // given with or without quotes ends up with exactly one pair.
            url = "\"" + url.Trim().TrimMatchingQuotes('"') + "\"";

            string browserPath = null;

            try
            {
                // First choice: the ProgId the user picked for http links, whose
                // shell\open\command default value holds the browser command line.
                using (var userChoiceKey = Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\Shell\\Associations\\UrlAssociations\\http\\UserChoice"))
                {
                    if (userChoiceKey != null)
                    {
                        using (var browserKey = Registry.ClassesRoot.OpenSubKey(Convert.ToString(userChoiceKey.GetValue("ProgId")) + "\\shell\\open\\command"))
                        {
                            if (browserKey != null)
                            {
                                browserPath = Convert.ToString(browserKey.GetValue(null));
                            }
                        }
                    }
                }
            }
            catch
            {
                browserPath = null;
            }

            // Second choice: the command registered for the HTTP class itself.
            if (string.IsNullOrEmpty(browserPath))
            {
                try
                {
                    using (var browserKey = Registry.ClassesRoot.OpenSubKey("HTTP\\shell\\open\\command"))
                    {
                        if (browserKey != null)
                        {
                            browserPath = Convert.ToString(browserKey.GetValue(null));
                        }
                    }
                }
                catch
                {
                    browserPath = null;
                }
            }

            // Last choice: the default value of the per-user http association key.
            if (string.IsNullOrEmpty(browserPath))
            {
                try
                {
                    using (var httpKey = Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\Shell\\Associations\\UrlAssociations\\http"))
                    {
                        if (httpKey != null)
                        {
                            browserPath = Convert.ToString(httpKey.GetValue(null));
                        }
                    }
                }
                catch
                {
                    browserPath = null;
                }
            }

            // If every lookup failed, browserPath is still null, CommandLineToArgs returns an
            // empty array, and the address is started directly.
            var args = browserPath.CommandLineToArgs();

            if (args == null || args.Length == 0)
            {
                Process.Start(url);
                return;
            }

            // args[0] is the program, and the rest are rejoined with single spaces after their own
            // surrounding quotes were trimmed.
            var invokeArgs = string.Join(" ", args.Skip(1).ToArray());

            // Example: the command "C:\b\b.exe" --single "%1" splits into C:\b\b.exe, --single and
            // %1, so invokeArgs is --single %1 and the %1 branch puts the quoted address in its
            // place; with no placeholder the address is appended.
            if (invokeArgs.Contains("\"%1\""))
            {
                invokeArgs = invokeArgs.Replace("\"%1\"", url);
            }
            else if(invokeArgs.Contains("%1"))
            {
                invokeArgs = invokeArgs.Replace("%1", url);
            }
            else
            {
                invokeArgs = invokeArgs + " " + url;
            }
            Process.Start(args[0], invokeArgs);
        }

        /// <summary>
        /// folderOrFile may be a folder, whose named files are selected, or a file, which is shown
        /// selected in its parent folder.
        /// </summary>
        public static void OpenFolderAndSelectFiles(this string folderOrFile, params string[] filesToSelect)
        {
            if (!System.IO.Directory.Exists(folderOrFile) && !System.IO.File.Exists(folderOrFile))
                return;

            var pidlFolder = ILCreateFromPath(folderOrFile);
            try
            {
                if (System.IO.Directory.Exists(folderOrFile))
                {
                    // Names that are not existing files are dropped before their ID lists are
                    // made.
                    var pidlFiles = filesToSelect.Where(System.IO.File.Exists).Select(ILCreateFromPath).ToArray();
                    try
                    {
                        // With no files to select, the folder is opened with a single zero item
                        // pointer in place of a selection.
                        if (pidlFiles.Length == 0)
                            SHOpenFolderAndSelectItems(pidlFolder, 1, new[] { IntPtr.Zero }, OpenFolderAndSelectItems.None);
                        else
                            SHOpenFolderAndSelectItems(pidlFolder, (uint)pidlFiles.Length, pidlFiles, OpenFolderAndSelectItems.None);
                    }
                    finally
                    {
                        // Each file ID list is freed even if the shell call throws.
                        Array.ForEach(pidlFiles, Marshal.FreeCoTaskMem);
                    }
                }
                else if (System.IO.File.Exists(folderOrFile))
                {
                    // A zero item count with a file's ID list makes the shell open that file's
                    // parent folder and select the file.
                    SHOpenFolderAndSelectItems(pidlFolder, 0, null, OpenFolderAndSelectItems.None);
                }
            }
            finally
            {
                Marshal.FreeCoTaskMem(pidlFolder);
            }
        }

        /// <summary>
        /// Splits at delimiters outside quote pairs, then trims each part and strips one pair of
        /// surrounding quotes. Empty parts are dropped, so repeated spaces yield no empty
        /// arguments.
        /// </summary>
        private static String[] CommandLineToArgs(this string commandLine, char delimiter = ' ', char quote = '"')
        {
            if (commandLine == null)
                return new string[] { };

            var inQuotes = false;
            // inQuotes is captured by the lambda and flipped on every quote character, so a
            // delimiter inside quotes stays part of the argument.
            return commandLine.Split(c =>
            {
                if (c == quote)
                    inQuotes = !inQuotes;

                return !inQuotes && c == delimiter;
            }).Select(arg => arg.Trim().TrimMatchingQuotes(quote)).Where(arg => !string.IsNullOrEmpty(arg)).ToArray();
        }

        /// <summary>
        /// Each character is tested by the predicate in order, and every match ends a part. The
        /// text after the last match is always returned as the final part, even if it is empty.
        /// </summary>
        private static IEnumerable<string> Split(this string str, Func<char, bool> predicate)
        {
            if (string.IsNullOrEmpty(str))
                yield break;

            var start = 0;

            for (var index = 0; index < str.Length; index++)
            {
                if (!predicate(str[index]))
                    continue;

                yield return str.Substring(start, index - start);
                start = index + 1;
            }

            yield return str.Substring(start);
        }

        /// <summary>
        /// One quote is removed from each end only when both ends hold it; a single-character
        /// string is returned unchanged, and null becomes empty.
        /// </summary>
        private static string TrimMatchingQuotes(this string str, char quote = '"') 
        {
            if (string.IsNullOrEmpty(str))
                return string.Empty;

            if (str.Length >= 2 && str[0] == quote && str[str.Length - 1] == quote)
                return str.Substring(1, str.Length - 2);

            return str;
        }
    }
}
