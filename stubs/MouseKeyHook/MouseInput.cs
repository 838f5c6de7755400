// Stand-in for the MouseKeyHook library (Gma.System.MouseKeyHook), which no registry serves, and
// for WindowsMouseHook.MouseHook. This file is the one mouse engine behind both: it turns raw
// mouse messages at screen positions into down, move, up, click and drag events.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Gma.System.MouseKeyHook
{
    /// <summary>
    /// Mouse event data with a Handled flag: a handler that sets it stops the message from going
    /// on to the window it was meant for.
    /// </summary>
    public class MouseEventExtArgs : MouseEventArgs
    {
        public MouseEventExtArgs(MouseButtons button, int clicks, Point point, int delta)
            : base(button, clicks, point.X, point.Y, delta)
        {
        }

        public bool Handled { get; set; }
    }

    internal sealed class MouseInput
    {
        internal const int WM_MOUSEMOVE = 0x0200;
        internal const int WM_LBUTTONDOWN = 0x0201;
        internal const int WM_LBUTTONUP = 0x0202;
        internal const int WM_RBUTTONDOWN = 0x0204;
        internal const int WM_RBUTTONUP = 0x0205;
        internal const int WM_MBUTTONDOWN = 0x0207;
        internal const int WM_MBUTTONUP = 0x0208;

        private MouseButtons pressed = MouseButtons.None;
        private Point downPosition;
        private bool dragging;

        public event EventHandler<MouseEventExtArgs> MouseDown;
        public event EventHandler<MouseEventExtArgs> MouseMove;
        public event EventHandler<MouseEventExtArgs> MouseUp;
        public event EventHandler<MouseEventExtArgs> MouseClick;
        public event EventHandler<MouseEventExtArgs> MouseDragStarted;
        public event EventHandler<MouseEventExtArgs> MouseDragFinished;

        /// <summary>
        /// Raises the events for one message at a screen position. Returns true when a handler
        /// marked it handled. Other messages are let through untouched.
        /// </summary>
        public bool Process(int msg, Point screenPosition, object sender)
        {
            switch (msg)
            {
                case WM_LBUTTONDOWN: return Down(MouseButtons.Left, screenPosition, sender);
                case WM_RBUTTONDOWN: return Down(MouseButtons.Right, screenPosition, sender);
                case WM_MBUTTONDOWN: return Down(MouseButtons.Middle, screenPosition, sender);
                case WM_LBUTTONUP: return Up(MouseButtons.Left, screenPosition, sender);
                case WM_RBUTTONUP: return Up(MouseButtons.Right, screenPosition, sender);
                case WM_MBUTTONUP: return Up(MouseButtons.Middle, screenPosition, sender);
                case WM_MOUSEMOVE: return Moved(screenPosition, sender);
                default: return false;
            }
        }

        private bool Down(MouseButtons button, Point position, object sender)
        {
            pressed = button;
            downPosition = position;
            dragging = false;
            return Raise(MouseDown, button, 1, position, sender);
        }

        private bool Moved(Point position, object sender)
        {
            bool handled = Raise(MouseMove, pressed, 0, position, sender);
            // A drag starts once the pressed mouse leaves the system's drag rectangle around the
            // point where it went down.
            if (pressed != MouseButtons.None && !dragging)
            {
                Size dragSize = SystemInformation.DragSize;
                Rectangle dragRect = new Rectangle(downPosition.X - dragSize.Width / 2, downPosition.Y - dragSize.Height / 2,
                    dragSize.Width, dragSize.Height);
                if (!dragRect.Contains(position))
                {
                    dragging = true;
                    handled |= Raise(MouseDragStarted, pressed, 0, position, sender);
                }
            }
            return handled;
        }

        private bool Up(MouseButtons button, Point position, object sender)
        {
            bool handled = Raise(MouseUp, button, 1, position, sender);
            if (button == pressed)
            {
                // Releasing after a drag finishes it; releasing where it went down is a click.
                handled |= dragging
                    ? Raise(MouseDragFinished, button, 1, position, sender)
                    : Raise(MouseClick, button, 1, position, sender);
                pressed = MouseButtons.None;
                dragging = false;
            }
            return handled;
        }

        private static bool Raise(EventHandler<MouseEventExtArgs> handler, MouseButtons button, int clicks, Point position, object sender)
        {
            if (handler == null)
            {
                return false;
            }
            MouseEventExtArgs e = new MouseEventExtArgs(button, clicks, position, 0);
            handler(sender, e);
            return e.Handled;
        }
    }
}
