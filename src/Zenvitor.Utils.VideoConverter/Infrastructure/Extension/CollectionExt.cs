using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Component;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    /// <summary>
    /// Sequence and collection helpers.
    /// </summary>
    public static class CollectionExt
    {
        public static bool IsNullOrEmpty<T>(this ICollection<T> collection) => collection == null || collection.Count == 0;

        public static void ForEach<T>(this IEnumerable<T> source, Action<T> action)
        {
            foreach (var item in source) action(item);
        }

        public static void ForEach<T>(this IEnumerable<T> source, Action<T, int> action)
        {
            var index = 0;
            foreach (var item in source) action(item, index++);
        }

        /// <summary>
        /// Runs the action on each item, with its index, as the sequence is enumerated.
        /// </summary>
        public static IEnumerable<T> Do<T>(this IEnumerable<T> source, Action<T, int> action)
        {
            return source.Select((item, index) =>
            {
                action(item, index);
                return item;
            });
        }

        public static IEnumerable<T> Do<T>(this IEnumerable<T> source, Action<T> action) => source.Do((item, index) => action(item));

        public static IEnumerable<T> StartWith<T>(this IEnumerable<T> source, params T[] values) => values.Concat(source);

        public static IEnumerable<T> EndWith<T>(this IEnumerable<T> source, params T[] values) => source.Concat(values);

        public static IEnumerable<T> SkipLast<T>(this IEnumerable<T> source, int count)
        {
            var list = source.ToList();
            return list.Take(Math.Max(0, list.Count - count));
        }

        /// <summary>
        /// Takes items while the running total, including the item, passes the predicate.
        /// </summary>
        public static IEnumerable<T> TakeWhileAggregate<T, TAccumulate>(this IEnumerable<T> source, TAccumulate seed, Func<TAccumulate, T, TAccumulate> func, Func<TAccumulate, bool> predicate)
        {
            var accumulate = seed;
            foreach (var item in source)
            {
                accumulate = func(accumulate, item);
                if (!predicate(accumulate)) yield break;
                yield return item;
            }
        }

        /// <summary>
        /// Overlays the older items with the newer ones that equal them.
        /// </summary>
        public static IEnumerable<T> Patch<T>(this IEnumerable<T> older, IEnumerable<T> newer, Func<T, T, T> patch)
        {
            var newerList = newer.ToList();
            return older.Select(item =>
            {
                var match = newerList.FirstOrDefault(other => Equals(other, item));
                return match == null ? item : patch(item, match);
            });
        }

        public static T GetAssemblyAttribute<T>(this Assembly assembly) where T : Attribute => assembly.GetCustomAttributes(typeof(T), false).OfType<T>().FirstOrDefault();

        public static void RemoveAndDispose(this Control parent, Control child)
        {
            parent.Controls.Remove(child);
            child.Dispose();
        }

        internal static void AddRangeObjects(this SyncBindingSource bindingSource, IEnumerable<object> items)
        {
            bindingSource.RaiseListChangedEvents = false;
            try
            {
                items.ForEach(item => bindingSource.Add(item));
            }
            finally
            {
                bindingSource.RaiseListChangedEvents = true;
                bindingSource.ResetBindings(false);
            }
        }
    }
}
