using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq.Expressions;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Helper
{
    /// <summary>
    /// INotifyPropertyChanged base whose property names come from lambda expressions.
    /// </summary>
    [Serializable]
    public abstract class BindableBase : INotifyPropertyChanged
    {
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        protected bool SetProperty<T>(ref T storage, T value, Expression<Func<T>> property, Func<T, T, bool> equality = null)
        {
            if (equality?.Invoke(storage, value) ?? EqualityComparer<T>.Default.Equals(storage, value)) return false;

            storage = value;
            OnPropertyChanged(property);
            return true;
        }

        protected void OnPropertyChanged<T>(Expression<Func<T>> property)
        {
            OnPropertyChanged(property.ExtractPropertyName());
        }

        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
