/*
 * Tells single clicks from double clicks on one WPF element and runs a separate callback for each.
 * Init stores both callbacks in static fields, hooks the element's preview left-button-down event
 * and sets up a WinForms timer that runs for the system double-click time, so Init must run before
 * any click. The first click arms the timer and records the time and a click area. A second click
 * inside that area within 250 ms stops the timer and runs the double-click action; otherwise the
 * timer's tick runs the single-click action.
 */
using System;
using System.Windows.Media;
using MessageBox = System.Windows.MessageBox;
using System.Windows.Forms;
using IWin32Window = System.Windows.Interop.IWin32Window;
using log4net;
using Newtonsoft.Json;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using Zenvitor.LightEditorPro.Extensions;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Services;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.Utils.WinAPI;
using Zenvitor.WPS;
using DrawingPoint = System.Drawing.Point;

namespace Zenvitor.LightEditorPro.Helpers
{
    class ControlHelper
    {
        private static DateTime _lastClick;
        private static bool _inDoubleClick = false;
        private static System.Drawing.Rectangle _doubleClickArea;
        private static TimeSpan _doubleClickMaxTime;
        private static Action _doubleClickAction;
        private static Action _singleClickAction;
        private static System.Windows.Forms.Timer _clickTimer;
        private static FrameworkElement _user;

        public static void Init(FrameworkElement user, Action singleClickAction, Action doubleClickAction)
        {
            _singleClickAction = singleClickAction;
            _doubleClickAction = doubleClickAction;
            _doubleClickMaxTime = TimeSpan.FromMilliseconds(250);

            _clickTimer = new System.Windows.Forms.Timer();
            _clickTimer.Interval = SystemInformation.DoubleClickTime;
            _clickTimer.Tick += ClickTimer_Tick;

            _user = user;
            _user.PreviewMouseLeftButtonDown += User_MouseDown;
        }

        private static void User_MouseDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            if (_inDoubleClick)
            {
                // The flag is cleared whatever the outcome; a second click outside the area or
                // later than 250 ms leaves the timer running, so its tick still delivers the
                // single-click action for the first click.
                _inDoubleClick = false;
                TimeSpan interval = DateTime.Now - _lastClick;

                if (_doubleClickArea.Contains(e.GetPosition(_user).ToDrawingPoint()) && interval < _doubleClickMaxTime)
                {
                    _clickTimer.Stop();
                    _doubleClickAction();
                }
            }
            else
            {
                _clickTimer.Stop();
                _clickTimer.Start();
                _lastClick = DateTime.Now;
                _inDoubleClick = true;
                // Builds a box of the system double-click size centred on the click, in element
                // coordinates; e.g. a 4×4 size and a click at (100, 50) give the rectangle from
                // (98, 48) sized 4×4.
                _doubleClickArea = new System.Drawing.Rectangle(new DrawingPoint(e.GetPosition(_user).ToDrawingPoint().X - (SystemInformation.DoubleClickSize.Width / 2),
                                                     e.GetPosition(_user).ToDrawingPoint().Y - (SystemInformation.DoubleClickSize.Height / 2)),
                                                     SystemInformation.DoubleClickSize);
            }
        }

        private static void ClickTimer_Tick(object sender, EventArgs e)
        {
            _inDoubleClick = false;
            _clickTimer.Stop();
            _singleClickAction();
        }

        
    }
}
