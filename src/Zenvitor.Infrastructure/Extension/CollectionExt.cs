using System.Collections.Generic;

namespace Zenvitor.Infrastructure.Extension
{
    public static class CollectionExt
    {
        /// <summary>
        /// Adds the items in order, for collections such as ObservableCollection that have no
        /// AddRange of their own.
        /// </summary>
        public static void AddRange<T>(this ICollection<T> collection, IEnumerable<T> items)
        {
            foreach (var item in items)
            {
                collection.Add(item);
            }
        }
    }
}
