/*
 * Raises a BindingSource's list-change notifications on the synchronization context of the thread
 * that created it, so handlers tied to controls run on that thread even when the list changes
 * elsewhere. Each constructor captures the context. OnListChanged sends the event through that
 * context and waits for it. When the item at the current position changes, every binding of the
 * currency manager reads its value again.
 */
using System.ComponentModel;
using System.Threading;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Component
{
    internal class SyncBindingSource : BindingSource
    {
        public SyncBindingSource()
        {
            // Captured once. On a thread with no current context this is null, and events are then
            // raised directly on the calling thread.
            SynchronizationContext = SynchronizationContext.Current;
            ListChanged += ReadBindingsOnItemChanged;
        }

        public SyncBindingSource(IContainer container) : base(container)
        {
            SynchronizationContext = SynchronizationContext.Current;
            ListChanged += ReadBindingsOnItemChanged;
        }

        public SynchronizationContext SynchronizationContext { get; }

        // Mono's bindings do not read a changed property of the current item again (.NET's follow
        // CurrentItemChanged), so a label bound to it kept its first text; they are read here.
        private void ReadBindingsOnItemChanged(object sender, ListChangedEventArgs e)
        {
            if (e.ListChangedType == ListChangedType.ItemChanged && e.NewIndex == Position)
                foreach (Binding binding in CurrencyManager.Bindings) binding.ReadValue();
        }

        protected override void OnListChanged(ListChangedEventArgs e)
        {
            if (SynchronizationContext != null)
            {
                try
                {
                    // Send blocks the caller until the handlers have run on the captured thread.
                    // The ListChanged handler registered in the constructor runs inside this call
                    // too.
                    SynchronizationContext.Send(
                        arg =>
                        {
                            base.OnListChanged(arg as ListChangedEventArgs);
                        }, e);
                }
                catch
                {
                    // If marshalling throws, the event is raised on the current thread instead.
                    // Any exception from that attempt is swallowed, so a list change never throws
                    // back to the code that made it.
                    try
                    {
                        base.OnListChanged(e);
                    }
                    catch
                    {
                    }
                }
                return;
            }
            base.OnListChanged(e);
        }
    }
}
