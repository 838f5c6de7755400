/*
 * Saves a registry key to a file and loads a file back into a key through native registry calls.
 * Each call enables the token privileges it needs beforehand and switches them off again in a
 * finally block. Native failures surface as Win32Exception carrying the system message text. Any
 * other exception is wrapped in InvalidOperationException together with the key name.
 * SetPrivileges, DeleteExistingFile and RetrieveErrorMessage are shared by both paths.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Win32;

namespace Zenvitor.Utils.VideoGrabber.Infrastructure.Helper
{
    internal class RegistryKeyHelper
    {

        /// <summary>
        ///     Select and LookupPrivilegeValues for Backup an Restore of Windows Registry,
        /// </summary>
        public static void BackupRegKeyToFile(RegistryKey key, string fileName,
            Api.NativeMethods.ExportKeyFormat flags, bool overrideFile = true)
        {
            // The privilege is enabled before the file is touched, so a failure while deleting the
            // file still reaches the finally that switches the privilege off.
            SetPrivileges(new[] { "SeBackupPrivilege" }, Api.NativeMethods.LuidAttributes.SePrivilegeEnabled);
            try
            {
                // When overrideFile is false and the file exists, the IOException thrown here is
                // wrapped as InvalidOperationException by the general catch below.
                DeleteExistingFile(fileName, overrideFile);
                // A nonzero result is a Win32 error code, and zero means success.
                var res = Api.NativeMethods.RegSaveKeyEx(key.Handle, fileName, IntPtr.Zero, (int) flags);
                if (res != 0)
                {
                    throw new Win32Exception(res, RetrieveErrorMessage(res).ToString());
                }
            }
            catch (Win32Exception)
            {
                // Rethrown unchanged, so the native error code is kept rather than being wrapped
                // by the general catch below.
                throw;
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException(
                        $"Failed to Export RegKey to File\r\n{key.Name}", ex);
            }
            finally
            {
                // Passing attributes of 0 turns the privilege back off, whether or not the save
                // succeeded.
                SetPrivileges(new[] { "SeBackupPrivilege" },0);
            }
        }

        /// <summary>
        /// Restoring needs both privileges. Unlike the backup path, no file is checked or deleted
        /// first.
        /// </summary>
        public static void RestoreRegKeyFromFile(RegistryKey key, string fileName,
            Api.NativeMethods.RestoreKeyFormat flags)
        {
            SetPrivileges(new[] {"SeBackupPrivilege", "SeRestorePrivilege"},
                Api.NativeMethods.LuidAttributes.SePrivilegeEnabled);
            try
            {
                var res = Api.NativeMethods.RegRestoreKey(key.Handle, fileName, (int) flags);
                if (res != 0)
                {
                    throw new Win32Exception(res, RetrieveErrorMessage(res).ToString());
                }
            } 
            catch (Win32Exception)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException(
                        $"Failed to Export RegKey to File\r\n{key.Name}", ex);
            }
            finally
            {
                SetPrivileges(new[] { "SeBackupPrivilege", "SeRestorePrivilege" }, 0);
            }
        }

        /// <summary>
        /// For each name, opens the current process token, looks up the name's LUID and applies
        /// attr to it as a one-entry privilege list. A name is skipped without error if its token
        /// cannot be opened or its LUID lookup fails.
        /// </summary>
        private static void SetPrivileges(IEnumerable<string> lookupPrivilegeValues,
            Api.NativeMethods.LuidAttributes attr = Api.NativeMethods.LuidAttributes.SePrivilegeEnabled)
        {
            if (lookupPrivilegeValues == null)
            {
                throw new ArgumentNullException(nameof(lookupPrivilegeValues));
            }

            foreach (var privilegeName in lookupPrivilegeValues)
            {
                var processHandle = Process.GetCurrentProcess().Handle;
                var currentToken = IntPtr.Zero;
                if (
                    Api.NativeMethods.OpenProcessToken(
                        processHandle,
                        Api.NativeMethods.LuidAttributes.TokenQuery |
                        Api.NativeMethods.LuidAttributes.TokenAdjustPrivileges, ref currentToken))
                {
                    try
                    {
                        Api.NativeMethods.TokenPrivilegeLuid privilegeLuid;
                        privilegeLuid.Count = 1;
                        privilegeLuid.Luid = 0;
                        privilegeLuid.Attr = attr;

                        if (Api.NativeMethods.LookupPrivilegeValue(null, privilegeName, ref privilegeLuid.Luid))
                        {
                            Api.NativeMethods.AdjustTokenPrivileges(currentToken, false, ref privilegeLuid, 0, IntPtr.Zero,
                                IntPtr.Zero);

                            // Success is judged by the last Win32 error after the adjust call. Any
                            // nonzero value throws, and the finally block still closes the token.
                            if (Marshal.GetLastWin32Error() != 0)
                            {
                                throw new Win32Exception();
                            }
                        }
                    }
                    finally
                    {
                        Api.NativeMethods.CloseHandle(currentToken);
                    }
                }
            }
        }

        /// <summary>
        /// Does nothing when the file is absent. An existing file is deleted only when overrideFile
        /// is true; otherwise an IOException is thrown.
        /// </summary>
        private static void DeleteExistingFile(string fileName, bool overrideFile)
        {
            if (File.Exists(fileName))
            {
                if (overrideFile)
                {
                    File.Delete(fileName);
                }
                else
                {
                    throw new IOException(string.Format("File\t{0} exist and cannot be override", fileName));
                }
            }
        }

        /// <summary>
        /// Fills a builder of capacity 261 with FormatMessage text for errorCode. The length passed
        /// is bounded by that capacity, and the builder is returned for callers to turn into the
        /// exception message.
        /// </summary>
        private static StringBuilder RetrieveErrorMessage(int errorCode)
        {
            var buf = new StringBuilder(261);
            Api.NativeMethods.FormatMessage(4096u,
                IntPtr.Zero, (uint) errorCode, 0, buf,
                (uint) buf.Capacity, null);

            return buf;
        }
    }
}
