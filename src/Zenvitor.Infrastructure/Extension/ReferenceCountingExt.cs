using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace Zenvitor.Infrastructure.Extension
{
    /// <summary>
    /// Shares one instance per key and value parameters, counting its references. The last
    /// release, or a release with destroy set, removes and disposes it.
    /// </summary>
    internal static class ReferenceCountingExt
    {
        /// <summary>
        /// An entry key pairs the caller's key with its value parameters, compared item by item.
        /// </summary>
        private class KeyComparer<TKey> : IEqualityComparer<Tuple<TKey, Array>>
        {
            private readonly IEqualityComparer<TKey> _comparer;

            public KeyComparer(IEqualityComparer<TKey> comparer)
            {
                this._comparer = comparer ?? EqualityComparer<TKey>.Default;
            }

            public bool Equals(Tuple<TKey, Array> x, Tuple<TKey, Array> y)
            {
                if (x == null || y == null) return x == null && y == null;
                return this._comparer.Equals(x.Item1, y.Item1) && StructuralComparisons.StructuralEqualityComparer.Equals(x.Item2, y.Item2);
            }

            public int GetHashCode(Tuple<TKey, Array> obj)
            {
                var h1 = this._comparer.GetHashCode(obj.Item1);
                return (h1 << 5) + h1 ^ StructuralComparisons.StructuralEqualityComparer.GetHashCode(obj.Item2);
            }
        }

        /// <summary>
        /// One repository per key and value type; the first caller's key comparer is kept.
        /// </summary>
        private static class Repository<TKey, TValue>
        {
            public static ConcurrentDictionary<Tuple<TKey, Array>, Tuple<TValue, long>> Get(IEqualityComparer<TKey> keyComparer)
            {
                return _instance ?? (_instance = new ConcurrentDictionary<Tuple<TKey, Array>, Tuple<TValue, long>>(new KeyComparer<TKey>(keyComparer)));
            }

            private static ConcurrentDictionary<Tuple<TKey, Array>, Tuple<TValue, long>> _instance;
        }

        /// <summary>
        /// Acquires the mapping for the key: a live entry gains a reference, otherwise a new
        /// TValue is made from valueParameters and isNew is set.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static TValue AcquireMapping<TKey, TValue>(this TKey key, out bool isNew, IEqualityComparer<TKey> keyComparer = null, params object[] valueParameters)
            where TValue : class
        {
            isNew = false;
            TValue value = default(TValue);
            if (key != null)
            {
                try
                {
                    var repo = Repository<TKey, TValue>.Get(keyComparer);
                    var insideKey = new Tuple<TKey, Array>(key, valueParameters ?? new object[] { 0 });
                    Tuple<TValue, long> valuePair;
                    if (repo.TryGetValue(insideKey, out valuePair) && valuePair != null && valuePair.Item1 != null && valuePair.Item2 > 0)
                    {
                        value = valuePair.Item1;
                        repo[insideKey] = new Tuple<TValue, long>(value, valuePair.Item2 + 1);
                    }
                    else
                    {
                        value = Activator.CreateInstance(typeof(TValue), valueParameters) as TValue;
                        if (value != null)
                        {
                            repo[insideKey] = new Tuple<TValue, long>(value, 1);
                            isNew = true;
                        }
                    }
                }
                catch
                {
                    // do not to throw any exceptions.
                }
            }
            return value;
        }

        /// <summary>
        /// Releases one reference and returns the value while references remain; the last one,
        /// or destroy, removes and disposes the value and returns null.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static TValue ReleaseMapping<TKey, TValue>(this TKey key, bool destroy = false, IEqualityComparer<TKey> keyComparer = null, params object[] valueParameters)
            where TValue : class
        {
            TValue value = default(TValue);
            if (key != null)
            {
                try
                {
                    var repo = Repository<TKey, TValue>.Get(keyComparer);
                    var insideKey = new Tuple<TKey, Array>(key, valueParameters ?? new object[] { 0 });
                    Tuple<TValue, long> valuePair;
                    if (repo.TryGetValue(insideKey, out valuePair) && valuePair != null)
                    {
                        if (!destroy && valuePair.Item1 != null && valuePair.Item2 > 1)
                        {
                            value = valuePair.Item1;
                            repo[insideKey] = new Tuple<TValue, long>(value, valuePair.Item2 - 1);
                        }
                        else
                        {
                            repo.TryRemove(insideKey, out valuePair);
                            (valuePair.Item1 as IDisposable)?.Dispose();
                        }
                    }
                }
                catch
                {
                    // do not to throw any exceptions.
                }
            }
            return value;
        }
    }
}
