using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.Serialization;
using System.Threading;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Infrastructure.Interfaces;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Containers {
    /// <summary>
    /// Provides a generic collection that supports data binding and additionally supports sorting.
    /// </summary>
    /// <typeparam name="TItem">The type of elements in the list.</typeparam>
    /// <remarks>See http://msdn.microsoft.com/msdnmag/issues/05/10/DataBinding/ for more information.</remarks>
    [Serializable]
    public class SortableBindingList<TItem> : BindingList<TItem> {
        private readonly IComparer _comparer;
        private readonly IComparer<TItem> _generalComparer;

        private volatile bool _isSorted;
        [NonSerialized]
        private volatile ListSortDirection _listSortDirection;
        [NonSerialized]
        private volatile PropertyDescriptor _propertyDescriptor;
        [NonSerialized]
        private ISynchronizationContext _synchronizationContext;

        /// <summary>
        /// Initializes a new instance of the BindingList class.
        /// </summary>
        public SortableBindingList() {
            SynchronizationContext = System.Threading.SynchronizationContext.Current;
        }

        /// <summary>
        /// Initializes a new instance of the SortableBindingList class with the specified general comparer.
        /// </summary>
        /// <param name="generalComparer">Used to compare properties.</param>
        public SortableBindingList(IComparer<TItem> generalComparer = null) : this() {
            _generalComparer = generalComparer;
        }

        /// <summary>
        /// Initializes a new instance of the SortableBindingList class with the specified non-general comparer.
        /// </summary>
        /// <param name="comparer">Used to compare properties.</param>
        public SortableBindingList(IComparer comparer = null) : this() {
            _comparer = comparer;
        }

        [OnDeserialized]
        private void OnDeserialized(StreamingContext context) {
            SynchronizationContext = System.Threading.SynchronizationContext.Current;
        }

        public SynchronizationContext SynchronizationContext {
            get { return _synchronizationContext == null ? null : _synchronizationContext.SynchronizationContext; }
            set { _synchronizationContext = new SynchronizationContextBase(value); }
        }

        #region IBindingList Members

        /// <summary>
        /// Gets a value indicating whether the list is currently sorted.
        /// </summary>
        /// <remarks>If this value is true, IBindingList.ApplySortCore was called and
        /// its parameters were valid.  If this value is false, no sort operation has been performed.</remarks>
        protected override bool IsSortedCore {
            get { return _isSorted; }
        }

        /// <summary>
        /// Gets the direction of the sort.
        /// </summary>
        protected override ListSortDirection SortDirectionCore {
            get { return _listSortDirection; }
        }

        /// <summary>
        /// Gets the property descriptor that is used for sorting the list if sorting is implemented in a derived class; otherwise, returns null
        /// </summary>
        protected override PropertyDescriptor SortPropertyCore {
            get { return _propertyDescriptor; }
        }

        /// <summary>
        /// Gets whether or not the current list supports sorting.
        /// </summary>
        protected override bool SupportsSortingCore {
            get { return true; }
        }

        #endregion
        #region

        protected override void ClearItems() {
            _synchronizationContext.ExecuteSend(base.ClearItems);
        }

        protected override void InsertItem(int index, TItem item) {
            _synchronizationContext.ExecuteSend((arg) => base.InsertItem(arg.index, arg.item), new {index, item});
        }

        protected override void RemoveItem(int index) {
            _synchronizationContext.ExecuteSend(base.RemoveItem, index);
        }

        protected override void SetItem(int index, TItem item) {
            _synchronizationContext.ExecuteSend((arg) => base.SetItem(arg.index, arg.item), new {index, item});
        }
        #endregion

        /// <summary>
        /// Add an item to the list as it does not currently exists in the list
        /// </summary>
        /// <param name="item">item to add to the list</param>
        /// <returns>true if item is added to the list, false if the item already exists in the list</returns>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        public bool AddDistinct(TItem item) {
            if (!this.Contains(item)) {
                this.Add(item);
                return true;
            }
            return false;
        }

        protected override void ApplySortCore(PropertyDescriptor propertyDescriptor, ListSortDirection direction) {
            _propertyDescriptor = propertyDescriptor;
            _listSortDirection = direction;

            var items = this.Items as List<TItem>;
            if (items != null) {
                if (items.Count > 1) {
                    if (_propertyDescriptor == null) {
                        if (_generalComparer != null)
                            items.Sort(_generalComparer);
                        else
                            items.Sort();

                        if (direction == ListSortDirection.Descending)
                            items.Reverse();
                    }
                    else {
                        items.Sort((x, y) => {
                            var factor = _listSortDirection == ListSortDirection.Ascending ? 1 : -1;
                            int result;
                            if (_comparer != null) {
                                if (_comparer is IPropertyComparer)
                                    (_comparer as IPropertyComparer).PropertyName = _propertyDescriptor.Name;
                                result = _comparer.Compare(_propertyDescriptor.GetValue(x), _propertyDescriptor.GetValue(y));
                            }
                            else
                                result = _propertyDescriptor.PropertyType == typeof (string)
                                    ? StringComparer.OrdinalIgnoreCase.Compare(_propertyDescriptor.GetValue(x), _propertyDescriptor.GetValue(y))
                                    : Comparer.DefaultInvariant.Compare(_propertyDescriptor.GetValue(x), _propertyDescriptor.GetValue(y));
                            return factor*result;
                        });
                    }
                }

                _isSorted = true;
                OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1));
            }
        }

        protected override void RemoveSortCore() {
            _isSorted = false;
            _propertyDescriptor = base.SortPropertyCore;
            _listSortDirection = base.SortDirectionCore;
        }
    }
}
