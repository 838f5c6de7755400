// Stand-in for the WindowsMouseHook library: the global mouse hook MouseHook, with the members the
// program calls. It is a low level mouse hook (WH_MOUSE_LL) fed into the same engine as the
// MouseKeyHook stand-in, so it works on Windows and fails where user32 is missing.
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Gma.System.MouseKeyHook;

namespace WindowsMouseHook
{
    public enum Buttons
    {
        None,
        Left,
        Right,
        Middle,
    }

    public static class MouseHook
    {
        private const int WH_MOUSE_LL = 14;

        private delegate IntPtr LowLevelMouseProc(int nCode, IntPtr wParam, IntPtr lParam);

        [StructLayout(LayoutKind.Sequential)]
        private struct MSLLHOOKSTRUCT
        {
            public int x;
            public int y;
            public int mouseData;
            public int flags;
            public int time;
            public IntPtr dwExtraInfo;
        }

        [DllImport("user32.dll", SetLastError = true)]
        private static extern IntPtr SetWindowsHookEx(int idHook, LowLevelMouseProc lpfn, IntPtr hMod, int dwThreadId);

        [DllImport("user32.dll", SetLastError = true)]
        private static extern bool UnhookWindowsHookEx(IntPtr hhk);

        [DllImport("user32.dll")]
        private static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);

        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        private static extern IntPtr GetModuleHandle(string lpModuleName);

        /// <summary>
        /// Event data in screen coordinates. Handled keeps the event from every other window.
        /// </summary>
        public class MouseEventArgs : EventArgs
        {
            public MouseEventArgs(Buttons button, Point location)
            {
                Button = button;
                Location = location;
            }

            public Buttons Button { get; }
            public Point Location { get; }
            public int X { get { return Location.X; } }
            public int Y { get { return Location.Y; } }
            public bool Handled { get; set; }
        }

        public static event EventHandler<MouseEventArgs> GlobalMouseDown;
        public static event EventHandler<MouseEventArgs> GlobalMouseMove;
        public static event EventHandler<MouseEventArgs> GlobalMouseUp;
        public static event EventHandler<MouseEventArgs> GlobalMouseClick;

        private static readonly MouseInput input = new MouseInput();
        // Kept in a field so the delegate handed to Windows lives as long as the hook.
        private static readonly LowLevelMouseProc hookProc = HookCallback;
        private static IntPtr hook = IntPtr.Zero;

        static MouseHook()
        {
            input.MouseDown += (sender, e) => e.Handled = Raise(GlobalMouseDown, e);
            input.MouseMove += (sender, e) => e.Handled = Raise(GlobalMouseMove, e);
            input.MouseUp += (sender, e) => e.Handled = Raise(GlobalMouseUp, e);
            input.MouseClick += (sender, e) => e.Handled = Raise(GlobalMouseClick, e);
        }

        /// <summary>
        /// When true, every mouse event is kept from the other windows, whatever the handlers do.
        /// </summary>
        public static bool Monopolize { get; set; }

        /// <summary>
        /// Installs or removes the hook. Installing needs a message loop on this thread.
        /// </summary>
        public static bool Enabled
        {
            get { return hook != IntPtr.Zero; }
            set
            {
                if (value && hook == IntPtr.Zero)
                {
                    hook = SetWindowsHookEx(WH_MOUSE_LL, hookProc,
                        GetModuleHandle(Process.GetCurrentProcess().MainModule.ModuleName), 0);
                    if (hook == IntPtr.Zero)
                    {
                        throw new Win32Exception(Marshal.GetLastWin32Error());
                    }
                }
                else if (!value && hook != IntPtr.Zero)
                {
                    UnhookWindowsHookEx(hook);
                    hook = IntPtr.Zero;
                }
            }
        }

        private static IntPtr HookCallback(int nCode, IntPtr wParam, IntPtr lParam)
        {
            if (nCode >= 0)
            {
                MSLLHOOKSTRUCT data = (MSLLHOOKSTRUCT)Marshal.PtrToStructure(lParam, typeof(MSLLHOOKSTRUCT));
                bool handled = input.Process(wParam.ToInt32(), new Point(data.x, data.y), null);
                if (handled || Monopolize)
                {
                    return new IntPtr(1);
                }
            }
            return CallNextHookEx(hook, nCode, wParam, lParam);
        }

        private static bool Raise(EventHandler<MouseEventArgs> handler, MouseEventExtArgs e)
        {
            if (handler == null)
            {
                return false;
            }
            MouseEventArgs args = new MouseEventArgs(ToButtons(e.Button), e.Location);
            handler(null, args);
            return args.Handled;
        }

        private static Buttons ToButtons(MouseButtons button)
        {
            switch (button)
            {
                case MouseButtons.Left: return Buttons.Left;
                case MouseButtons.Right: return Buttons.Right;
                case MouseButtons.Middle: return Buttons.Middle;
                default: return Buttons.None;
            }
        }
    }
}
