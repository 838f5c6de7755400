// Stand-in for the MouseKeyHook library (Gma.System.MouseKeyHook): Hook.AppEvents and the
// IKeyboardMouseEvents it hands out, with the members the program calls.
using System;
using System.Windows.Forms;

namespace Gma.System.MouseKeyHook
{
    public interface IKeyboardMouseEvents : IDisposable
    {
        event EventHandler<MouseEventArgs> MouseDragStarted;
        event EventHandler<MouseEventArgs> MouseDragFinished;
    }

    public static class Hook
    {
        /// <summary>
        /// Mouse events of this application's windows on the calling thread; dispose the result
        /// to stop them.
        /// </summary>
        public static IKeyboardMouseEvents AppEvents()
        {
            return new AppEventFacade();
        }

        /// <summary>
        /// Reads the mouse messages of this thread's windows before they are dispatched.
        /// </summary>
        private sealed class AppEventFacade : IKeyboardMouseEvents, IMessageFilter
        {
            private readonly MouseInput input = new MouseInput();

            public AppEventFacade()
            {
                input.MouseDragStarted += (sender, e) => MouseDragStarted?.Invoke(this, e);
                input.MouseDragFinished += (sender, e) => MouseDragFinished?.Invoke(this, e);
                Application.AddMessageFilter(this);
            }

            public event EventHandler<MouseEventArgs> MouseDragStarted;
            public event EventHandler<MouseEventArgs> MouseDragFinished;

            public bool PreFilterMessage(ref Message m)
            {
                return input.Process(m.Msg, Control.MousePosition, this);
            }

            public void Dispose()
            {
                Application.RemoveMessageFilter(this);
            }
        }
    }
}
