using System.Collections;
using System.Collections.Generic;

namespace Zenvitor.Infrastructure.Helper
{
    /// <summary>
    /// defines a property comparer
    /// </summary>
    public interface IPropertyComparer : IComparer
    {
        /// <summary>
        /// Name of the property whose values this comparer orders.
        /// </summary>
        string PropertyName { get; set; }
    }

    /// <summary>
    /// defines a property comparer of specific type
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public interface IPropertyComparer<in T> : IComparer<T>
    {
        /// <summary>
        /// Settable, so one comparer can be repointed.
        /// </summary>
        string PropertyName { get; set; }
    }
}
