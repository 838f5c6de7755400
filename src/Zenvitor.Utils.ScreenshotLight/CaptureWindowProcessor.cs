/*
 * Lets the user pick a window from a frozen screenshot. The screen is captured only after a short
 * pause in which the host's windows and menus can fade. The window list and the image are then
 * handed to a modal picker, and the chosen window's handle is returned.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight
{
    internal static class CaptureWindowProcessor
    {
        /// <summary>Lets the host's windows and menus fade before the screen is taken.</summary>
        public static void Delay(int delayUnit)
        {
            // Zero or negative delayUnit skips the pause. Otherwise it runs ten sleep-and-pump
            // rounds, so 50 gives about 500 ms.
            if (delayUnit > 0)
            {
                int tryCount = 0;
                while (tryCount++ < 10)           // 用于使窗口及菜单淡出
                {
                    Thread.Sleep(delayUnit);
                    // Pumping messages between sleeps lets pending repaints and fade animations
                    // finish while this thread waits.
                    Application.DoEvents();
                }
            }
        }

        /// <summary>
        /// Returns IntPtr.Zero when the capture fails, the dialog is not confirmed with OK, or no
        /// window was chosen.
        /// </summary>
        public static IntPtr SelectWindow(int delayUnit)
        {
            Delay(delayUnit);
            IntPtr? resultWindow = IntPtr.Zero;
            using (CaptureSurface surface = CaptureHandler.CaptureFullScreen(false))
            {
                if (surface != null)
                {
                    List<WindowDetails> windowList = WindowDetails.GetCurrentWindowDetails(1000);
                    var captureWindowForm = new CaptureFormWindow(surface, windowList);
                    if (captureWindowForm.ShowDialog() == DialogResult.OK)
                    {
                        resultWindow = captureWindowForm.ResultWindow?.Handle;
                    }
                }
            }

            // The null-conditional on ResultWindow can leave null here, which maps to IntPtr.Zero.
            return resultWindow == null ? IntPtr.Zero : resultWindow.Value;
        }
    }
}
