/*
 * Saves a registry key to a file and restores a key from such a file through the Win32 registry
 * calls. The backup privilege, and for a restore also the restore privilege, is enabled on the
 * process token before the call and disabled in a finally block afterwards. Native failures
 * surface as Win32Exception carrying the system message text, and other failures are wrapped in an
 * InvalidOperationException naming the key.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Microsoft.Win32;
using static Zenvitor.Utils.VideoConverter.Infrastructure.Api.NativeMethods;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Helper {
    internal class RegistryKeyHelper {
        public static void BackupRegKeyToFile(RegistryKey key, string fileName, ExportKeyFormat flags, bool overrideFile = true) {
            SetPrivileges(new[] {"SeBackupPrivilege"}, LuidAttributes.SePrivilegeEnabled);
            try {
                // The save call cannot write over an existing file, so any existing file is
                // deleted first. When overrideFile is false, the resulting IOException is wrapped
                // by the general catch below.
                DeleteExistingFile(fileName, overrideFile);

                // A nonzero return is itself the Win32 error code rather than a value for
                // GetLastError, so it goes straight into the exception.
                int ret = RegSaveKeyEx(key.Handle, fileName, IntPtr.Zero, (int) flags);
                if (ret != 0) {
                    throw new Win32Exception(ret, RetrieveErrorMessage(ret).ToString());
                }
            } catch (Win32Exception) {
                // Rethrown unchanged so the native error code is not buried inside the generic
                // wrapper below.
                throw;
            } catch (Exception ex) {
                throw new InvalidOperationException($"Failed to Export RegKey to File\r\n{key.Name}", ex);
            } finally {
                SetPrivileges(new List<string> {"SeBackupPrivilege"}, LuidAttributes.SePrivilegeDisabled);
            }
        }

        public static void RestoreRegKeyFromFile(RegistryKey key, string fileName, RestoreKeyFormat flags) {
            SetPrivileges(new List<string> {"SeBackupPrivilege", "SeRestorePrivilege"}, LuidAttributes.SePrivilegeEnabled);
            try {
                int ret = RegRestoreKey(key.Handle, fileName, (int) flags);
                if (ret != 0) {
                    throw new Win32Exception(ret, RetrieveErrorMessage(ret).ToString());
                }
            } catch (Win32Exception) {
                throw;
            } catch (Exception ex) {
                throw new InvalidOperationException($"Failed to Export RegKey to File\r\n{key.Name}", ex);
            } finally {
                SetPrivileges(new List<string> {"SeBackupPrivilege", "SeRestorePrivilege"}, LuidAttributes.SePrivilegeDisabled);
            }
        }

        private static void SetPrivileges(IEnumerable<string> lookupPrivilegeValues, LuidAttributes attr = LuidAttributes.SePrivilegeEnabled) {
            if (lookupPrivilegeValues == null) {
                throw new ArgumentNullException(nameof(lookupPrivilegeValues));
            }
            foreach (string privilege in lookupPrivilegeValues) {
                // A token is opened, adjusted and closed separately for each privilege name. A
                // name whose token cannot be opened or whose LUID cannot be looked up is skipped
                // without an error.
                var processHandle = Process.GetCurrentProcess().Handle;
                var tokenHandle = IntPtr.Zero;
                if (OpenProcessToken(processHandle, LuidAttributes.TokenQuery | LuidAttributes.TokenAdjustPrivileges, ref tokenHandle)) {
                    try {
                        TokenPrivilegeLuid tp;
                        // Adjusts exactly one privilege per call, using the LUID that
                        // LookupPrivilegeValue fills in just below.
                        tp.Count = 1;
                        tp.Luid = 0;
                        tp.Attr = attr;

                        if (LookupPrivilegeValue(null, privilege, ref tp.Luid)) {
                            AdjustTokenPrivileges(
                                tokenHandle,
                                false,
                                ref tp,
                                0,
                                IntPtr.Zero,
                                IntPtr.Zero);
                            // AdjustTokenPrivileges can return success without assigning the
                            // privilege, so the last error is checked instead. Any nonzero value,
                            // for example when the token lacks the privilege, throws a
                            // Win32Exception built from that same last error.
                            var lastErr = Marshal.GetLastWin32Error();
                            if (lastErr != 0) {
                                throw new Win32Exception();
                            }
                        }
                    } finally {
                        CloseHandle(tokenHandle);
                    }
                }
            }
        }

        private static void DeleteExistingFile(string fileName, bool overrideFile) {
            if (File.Exists(fileName)) {
                if (overrideFile) {
                    File.Delete(fileName);
                } else {
                    throw new IOException($"File\t{fileName} exist and cannot be override");
                }
            }
        }

        private static StringBuilder RetrieveErrorMessage(int errorCode) {
            // The buffer holds 261 characters. Flag 0x1000 makes FormatMessage look the code up in
            // the system message table and write the text into it, and callers only use its
            // ToString.
            var errMsg = new StringBuilder(261);

            FormatMessage(0x1000,
                IntPtr.Zero,
                (uint) errorCode,
                0,
                errMsg,
                261, null);
            return errMsg;
        }
    }
}
