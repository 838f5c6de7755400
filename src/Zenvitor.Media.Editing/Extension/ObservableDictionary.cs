using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;

namespace Zenvitor.Media.Editing.Extension
{
    /// <summary>
    /// A dictionary that tells bound views when an entry is set or it is cleared.
    /// </summary>
    public class ObservableDictionary<TKey, TValue> : Dictionary<TKey, TValue>, INotifyCollectionChanged, INotifyPropertyChanged
    {
        public event NotifyCollectionChangedEventHandler CollectionChanged;

        public event PropertyChangedEventHandler PropertyChanged;

        public new TValue this[TKey key]
        {
            get => base[key];
            set
            {
                base[key] = value;
                this.OnChanged();
            }
        }

        public new void Clear()
        {
            base.Clear();
            this.OnChanged();
        }

        private void OnChanged()
        {
            this.CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Count"));
        }
    }
}
