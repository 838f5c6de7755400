/*
 * Opens the Windows shell Properties dialog for a file by calling ShellExecuteEx with the
 * "properties" verb.
 */
using System;
using System.Runtime.InteropServices;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class FilePropertyHelper
    {

        /// <summary>
        /// Fields follow the native SHELLEXECUTEINFOW layout in order and type, since sequential
        /// marshalling copies them as declared; the Unicode charset matches the wide entry point
        /// below.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct SHELLEXECUTEINFO
        {
            public int cbSize;
            public uint fMask;
            public IntPtr hwnd;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string lpVerb;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string lpFile;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string lpParameters;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string lpDirectory;
            public int nShow;
            public IntPtr hInstApp;
            public IntPtr lpIDList;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string lpClass;
            public IntPtr hkeyClass;
            public uint dwHotKey;
            public IntPtr hIcon;
            public IntPtr hProcess;
        }

        private const int SW_SHOW = 5;
        private const uint SEE_MASK_INVOKEIDLIST = 12;

        [DllImport("shell32.dll", EntryPoint = "ShellExecuteEx", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool ShellExecuteEx(ref SHELLEXECUTEINFO lpExecInfo);

        public static void ShowFileProperties(string Filename)
        {
            SHELLEXECUTEINFO info = new SHELLEXECUTEINFO();
            // The shell reads cbSize to learn the structure's layout, so it must be the marshalled
            // size.
            info.cbSize = Marshal.SizeOf(info);
            info.lpVerb = "properties";
            info.lpFile = Filename;
            info.nShow = SW_SHOW;
            // SEE_MASK_INVOKEIDLIST makes the shell invoke the verb through the item's shortcut
            // menu handler, which supplies "properties".
            info.fMask = SEE_MASK_INVOKEIDLIST;
            ShellExecuteEx(ref info);
        }
    }
}
