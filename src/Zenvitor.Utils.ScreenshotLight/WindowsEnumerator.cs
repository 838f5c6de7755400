/*
 * Collects window handles by passing WindowEnum as the callback to User32.EnumChildWindows, which
 * routes each handle through the overridable OnWindowEnum into the shared items list. After
 * enumeration, each query method copies the parent's title and handle onto every collected entry
 * when a parent is given. It then filters by class name and a second test, and replaces items with
 * the entries that pass. Items stays null until a query runs, and each query discards the previous
 * result. Query methods return this so a caller can chain straight into Items.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.Utils.ScreenshotLight
{
    /// <summary>
    /// Enumerator of all the opened windows.
    /// </summary>
    class WindowsEnumerator
    {
        /// <summary>
        /// Filled by OnWindowEnum during enumeration, then swapped for the filtered list.
        /// </summary>
        private List<WindowDetails> items;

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
                GetWindows(parent.Handle, null);
            else
                GetWindows(IntPtr.Zero, null);

            return this;
        }

        public WindowsEnumerator GetWindows(IntPtr hWndParent, string classname)
        {
            // Must be reset before EnumChildWindows, because the callback appends to this list;
            // keeping the old one would mix in the previous query's windows.
            items = new List<WindowDetails>();
            List<WindowDetails> windowDetails = new List<WindowDetails>();

            User32.EnumChildWindows(hWndParent, new EnumWindowsProc(WindowEnum), 0);

            bool haveHandle = hWndParent != IntPtr.Zero;
            string parentText = null;
            if (haveHandle)
            {
                // Text that does not fit the 260-character buffer is cut off by GetWindowText.
                StringBuilder sb = new StringBuilder(260, 260);
                User32.GetWindowText(hWndParent, sb, sb.Capacity);
                parentText = sb.ToString();
            }

            foreach (WindowDetails w in items)
            {
                if (haveHandle)
                {
                    // Every child gets the parent's title as its Text, not its own.
                    w.Text = parentText;
                    w.ParentHandle = hWndParent;
                }
                // A null classname turns the filter off; otherwise the match is exact and
                // case-sensitive.
                if (classname == null || w.ClassName.Equals(classname))
                {
                    if (!WindowDetails.IsIgnoredWindow(w))
                    {
                        windowDetails.Add(w);
                    }
                }
            }
            items = windowDetails;

            return this;
        }

        public WindowsEnumerator GetChildMetroWindows(IntPtr hWndParent, string classname)
        {
            items = new List<WindowDetails>();
            List<WindowDetails> windowDetails = new List<WindowDetails>();

            User32.EnumChildWindows(hWndParent, new EnumWindowsProc(WindowEnum), 0);

            bool haveHandle = hWndParent != IntPtr.Zero;
            string parentText = null;
            if (haveHandle)
            {
                StringBuilder sb = new StringBuilder(260, 260);
                User32.GetWindowText(hWndParent, sb, sb.Capacity);
                parentText = sb.ToString();
            }

            foreach (WindowDetails w in items)
            {
                if (haveHandle)
                {
                    w.Text = parentText;
                    w.ParentHandle = hWndParent;
                }
                if (classname == null || w.ClassName.Equals(classname))
                {
                    // This is a substring test, and unlike GetWindows the IsIgnoredWindow check is
                    // not applied here.
                    if (w.ClassName.Contains("Windows.UI.Core.CoreWindow"))
                    {
                        windowDetails.Add(w);
                    }
                }
            }
            items = windowDetails;

            return this;
        }

        int WindowEnum(IntPtr hWnd, int lParam)
        {
            // Returning 1 keeps EnumChildWindows going and 0 stops it; OnWindowEnum as written
            // always returns true, so every child is visited.
            if (OnWindowEnum(hWnd))
                return 1;
            else
                return 0;
        }

        /// <summary>
        /// A subclass can override this to collect differently, or return false to end the
        /// enumeration early.
        /// </summary>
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
