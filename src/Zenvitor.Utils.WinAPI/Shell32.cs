using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Utils.WinAPI
{
    public enum FILEOP_FUNK : uint
    {
        FO_MOVE = 0x0001,
        FO_COPY = 0x0002,
        FO_DELETE = 0x0003,
        FO_RENAME = 0x0004,
    }

    [Flags]
    public enum FILEOP_FLAGS : ushort
    {
        FOF_NOCONFIRMATION = 0x0010,
        FOF_ALLOWUNDO = 0x0040,
    }

    /// <summary>
    /// SHFILEOPSTRUCT. pFrom and pTo are lists of names, each ending in a null, and the list
    /// ends in a second null.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
    public struct SHFILEOPSTRUCT
    {
        public IntPtr hwnd;
        public FILEOP_FUNK wFunc;
        [MarshalAs(UnmanagedType.LPTStr)]
        public string pFrom;
        [MarshalAs(UnmanagedType.LPTStr)]
        public string pTo;
        public FILEOP_FLAGS fFlags;
        public bool fAnyOperationsAborted;
        public IntPtr hNameMappings;
        [MarshalAs(UnmanagedType.LPTStr)]
        public string lpszProgressTitle;
    }

    public static class Shell32
    {
        [DllImport("shell32.dll", EntryPoint = "SHFileOperation", CharSet = CharSet.Auto)]
        private static extern int SHFileOperationNative(ref SHFILEOPSTRUCT lpFileOp);

        /// <summary>
        /// The marshaller ends a string in one null, so the list's closing null is added to a
        /// single name here. Returns 0 on success.
        /// </summary>
        public static int SHFileOperation(ref SHFILEOPSTRUCT lpFileOp)
        {
            lpFileOp.pFrom = EndList(lpFileOp.pFrom);
            lpFileOp.pTo = EndList(lpFileOp.pTo);
            return SHFileOperationNative(ref lpFileOp);
        }

        private static string EndList(string names)
        {
            return names == null || names.EndsWith("\0", StringComparison.Ordinal) ? names : names + "\0";
        }
    }
}
