/*
 * Opens the light editor from whichever window is active, hides that window while the editor is
 * open, and shows it again when the editor reports "close". Show records the window in the static
 * FromWin. The callback registered by Init reads FromWin back through StateChanged, then passes
 * the state on to LightEditorChanged listeners, so Init must run before the editor reports back.
 * SetDllCallDir sets up where native and managed editor libraries are found.
 */
using Zenvitor.LightEditorPro;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Views;
using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
    internal static class LightEditorOperate
    {

		[DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern bool SetDllDirectory(string lpPathName);
		public static FromWin FromWin { get; set; }
        public static event Action<string> LightEditorChanged;
        public static void Init()
        {
            LightEditorMain.LightEditorChanged = LightEditorChang;
            LightEditorMain.Init(AppSettings.AppType, App.ShowLuka);
        }
        public static void Show(string filePath="", EditorFuncionID functionID = EditorFuncionID.None)
        {
            // The video edit window takes precedence over the main window when it is loaded.
            FromWin = FromWin.Main;
            if (VideoEditWindow.Instance != null && VideoEditWindow.Instance.IsLoaded)
            {
                FromWin = FromWin.Editor;
            }
            switch (FromWin)
            {
                case FromWin.Main:
                    MainWindow.Instance.Visibility = System.Windows.Visibility.Hidden;
                    break;
                case FromWin.Editor:
                    VideoEditWindow.Instance.Visibility = System.Windows.Visibility.Hidden;
                    break;
                default:
                    break;
            }
            LightEditorMain.ShowMain(AppSettings.OutputSaveDir, filePath, functionID);
        }
        public static bool HasActived()
        {
            if (LightEditorMain.IsLoaded)
            {
                LightEditorMain.ActiveMain();
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// The hidden window is restored first, then subscribers are notified with the same state
        /// string.
        /// </summary>
        public static void LightEditorChang(string state)
        {
            StateChanged(state);
            LightEditorChanged?.Invoke(state);
        }
        /// <summary>
        /// Only the "close" state has an effect, and FromWin must still hold the value set by Show.
        /// </summary>
        public static void StateChanged(string state)
        {
            if (state == "close")
            {
                switch (FromWin)
                {
                    case FromWin.Main:
                        MainWindow.Instance.Visibility = System.Windows.Visibility.Visible;
                        break;
                    case FromWin.Editor:
                        VideoEditWindow.Instance.Visibility = System.Windows.Visibility.Visible;
                        break;
                    default:
                        break;
                }
            }
        }
        /// <summary>
        /// Adds the LightEditorSoft folder to the native DLL search path and installs an
        /// AssemblyResolve handler; it needs to run before the editor assemblies are first
        /// requested.
        /// </summary>
        public static void SetDllCallDir()
        {
            SetDllDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LightEditorSoft"));

            AppDomain.CurrentDomain.AssemblyResolve += (sender, args) =>
            {
                string name = new AssemblyName(args.Name).Name;

                // Returning null for satellite resource assemblies lets resource lookup fall back
                // to the neutral resources instead of probing for files.
                if (name.EndsWith(".resources"))
                    return null;

                string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LightEditorSoft", name + ".dll");
                if (File.Exists(path))
                    return Assembly.LoadFrom(path);

                path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name + ".dll");
                if (File.Exists(path))
                    return Assembly.LoadFrom(path);

                path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Environment.Is64BitProcess ? "x64" : "x86", name + ".dll");
                if (File.Exists(path))
                    return Assembly.LoadFrom(path);

                return null;
            };
        }
    }
}
