/*
 * An ObservableCollection whose change notifications are raised on the SynchronizationContext
 * captured when the instance was created, so items can be added or removed on a worker thread
 * while bound handlers still run on the thread that owns that context. Both notification overrides
 * compare the current context with the captured one. When they match, the base raiser is called
 * directly; otherwise the call is marshalled with Send, which blocks the modifying thread until
 * every handler has returned.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;

namespace Zenvitor.LightEditorPro
{
    /// <summary>
    /// Asynchronous observable collection class
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class AsyncObservableCollection<T> : ObservableCollection<T>
    {
        /// <summary>
        /// Captured during construction, so create the collection on the thread whose context
        /// should receive events, normally the UI thread. If no context exists at that moment this
        /// field is null, and only changes made on threads that also have no context can then be
        /// raised.
        /// </summary>
        public System.Threading.SynchronizationContext _synchronizationContext = System.Threading.SynchronizationContext.Current;
        public AsyncObservableCollection()
        {

        }

        public AsyncObservableCollection(IEnumerable<T> list) : base(list)
        {

        }

        /// <summary>
        /// Override OnCollectionChanged event
        /// </summary>
        /// <param name="e">NotifyCollectionChangedEventArgs</param>
        protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
        {
            if (System.Threading.SynchronizationContext.Current == _synchronizationContext)
            {
                RaiseCollectionChanged(e);
            }
            else
            {
                // The event args travel as Send's state object and are cast back in
                // RaiseCollectionChanged; only the notification is marshalled, the list itself was
                // already changed on the calling thread.
                _synchronizationContext.Send(RaiseCollectionChanged, e);
            }
        }

        /// <summary>
        /// Raise OnCollectionChanged event
        /// </summary>
        /// <param name="param">NotifyCollectionChangedEventArgs</param>
        private void RaiseCollectionChanged(object param)
        {
            base.OnCollectionChanged((NotifyCollectionChangedEventArgs)param);
        }

        /// <summary>
        /// Override OnPropertyChanged event
        /// </summary>
        /// <param name="e">PropertyChangedEventArgs</param>
        protected override void OnPropertyChanged(System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (System.Threading.SynchronizationContext.Current == _synchronizationContext)
            {
                RaisePropertyChanged(e);
            }
            else
            {
                // Same marshalling as for collection changes, so Count and indexer property
                // notifications arrive on the same thread as the matching collection event.
                _synchronizationContext.Send(RaisePropertyChanged, e);
            }
        }

        /// <summary>
        /// Raise OnPropertyChanged event
        /// </summary>
        /// <param name="param">PropertyChangedEventArgs</param>
        private void RaisePropertyChanged(object param)
        {
            base.OnPropertyChanged((System.ComponentModel.PropertyChangedEventArgs)param);
        }
    }
}
