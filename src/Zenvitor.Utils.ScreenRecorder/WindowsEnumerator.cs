/*
 * Collects windows under a parent handle, or top-level windows when the handle is zero, through
 * the native child-window enumeration, then filters them by class name and ignore rules. The
 * callback OnWindowEnum appends to the items field, which GetWindows resets before enumerating; a
 * subclass can override it to change what is collected. Each GetWindows call replaces Items and
 * returns the same instance for chaining.
 */
using System;
using System.Text;
using System.Collections.Generic;

using Zenvitor.Utils.WinAPI;
using log4net;

namespace Zenvitor.Utils.ScreenRecorder
{
	/// <summary>
	/// Will enumerate all visible windows, not all enumerable windows
	/// </summary>
	public class WindowsEnumerator
	{
		private List<WindowDetails> items;
        private ILog log = LogManager.GetLogger(typeof(WindowsEnumerator));

        //public
		public List<WindowDetails> Items
		{
			get { return items; }
		}

		public WindowsEnumerator GetWindows()
		{
			GetWindows(IntPtr.Zero, null);
			return this;
		}

        public WindowsEnumerator GetWindows(WindowDetails parent)
        {
            if (parent != null)
            {
                GetWindows(parent.Handle, null);
            }
            else
            {
                GetWindows(IntPtr.Zero, null);
            }
            return this;
        }

		public WindowsEnumerator GetWindows(IntPtr hWndParent, string classname)
		{
			items = new List<WindowDetails>();
			List<WindowDetails> windows = new List<WindowDetails>();

			// The callback fills items during this call, so the filtering below sees every window
			// collected.
			User32.EnumChildWindows(hWndParent, new EnumWindowsProc(WindowEnum), 0);
			bool isChild = hWndParent != IntPtr.Zero;
			string text = null;
			if (isChild)
			{
				// The title buffer holds 260 characters, so longer parent titles are cut.
				StringBuilder title = new StringBuilder(260, 260);
				User32.GetWindowText(hWndParent, title, title.Capacity);
				text = title.ToString();
			}

			foreach (WindowDetails window in items)
			{
				if (isChild)
				{
					// Child windows take the parent's title as their Text, not their own.
					window.Text = text;
					window.ParentHandle = hWndParent;
				}
				// A null classname keeps every window; otherwise the class name must match
				// exactly, case included.
				if (classname == null || window.ClassName.Equals(classname))
				{
					if (!WindowDetails.IsIgnoredWindow(window))
					{
						windows.Add(window);
					}
				}
			}

			items = windows;

			return this;
		}

		private int WindowEnum(IntPtr hWnd, int lParam)
		{
			// A nonzero return tells the native enumeration to go on; since OnWindowEnum here
			// always returns true, every window is visited.
			if (OnWindowEnum(hWnd))
			{
				return 1;
			}
			return 0;
		}

		protected virtual bool OnWindowEnum(IntPtr hWnd)
		{
			if (!WindowDetails.IsIgnoredHandle(hWnd))
			{
				items.Add(new WindowDetails(hWnd));
			}

			return true;
		}
	} 
}
