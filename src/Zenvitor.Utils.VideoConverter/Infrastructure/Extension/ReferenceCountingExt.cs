using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    /// <summary>
    /// The reference counting extension.
    /// </summary>
    internal static class ReferenceCountingExt
    {
        /// <summary>
        /// An entry key pairs the caller's key with an array of value parameters. The array is
        /// compared element by element, so two separately built arrays with equal items map to the
        /// same entry.
        /// </summary>
        private class KeyComparer<TKey> : IEqualityComparer<Tuple<TKey, Array>>
        {
            private readonly IEqualityComparer<TKey> _comparer;

            public KeyComparer(IEqualityComparer<TKey> comparer)
            {
                this._comparer = comparer ?? EqualityComparer<TKey>.Default;
            }

            #region Implementation of IEqualityComparer<in Tuple<TKey,Array>>

            public bool Equals(Tuple<TKey, Array> x, Tuple<TKey, Array> y)
            {
                // Two null tuples are equal, and a null tuple never equals a non-null one.
                if (x == null || y == null) return x == null && y == null;
                return this._comparer.Equals(x.Item1, y.Item1) && StructuralComparisons.StructuralEqualityComparer.Equals(x.Item2, y.Item2);
            }

            public int GetHashCode(Tuple<TKey, Array> obj)
            {
                return CombineHashCodes(this._comparer.GetHashCode(obj.Item1), StructuralComparisons.StructuralEqualityComparer.GetHashCode(obj.Item2));
            }

            private static int CombineHashCodes(int h1, int h2)
            {
                // Addition binds tighter than XOR, so this is 33 * h1 ^ h2. For example, h1 = 1
                // and h2 = 2 give 33 ^ 2 = 35. Overflow wraps around.
                return (h1 << 5) + h1 ^ h2;
            }

            private static int CombineHashCodes(int h1, int h2, int h3)
            {
                return CombineHashCodes(CombineHashCodes(h1, h2), h3);
            }

            #endregion
        }

        /// <summary>
        /// Acquires the mapping for the specified key.
        /// </summary>
        /// <typeparam name="TKey">The type of the key.</typeparam>
        /// <typeparam name="TValue">The type of the value.</typeparam>
        /// <param name="key">The key.</param>
        /// <param name="isNew">The flag that indicates the key mapping has just finished.</param>
        /// <param name="keyParameters">The key parameters.</param>
        /// <param name="valueFactory">The value factory when a reference count is 0.</param>
        /// <returns>
        /// The value indicates the specified key mapping, otherwise <c>null</c>.
        /// </returns>
        /// <exception cref="ArgumentNullException"><paramref name="valueFactory"/></exception>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static TValue AcquireMapping<TKey, TValue>(this TKey key, out bool isNew, IEqualityComparer<TKey> keyParameters, Func<TValue> valueFactory)
            where TValue : class
        {
            // value factory cannot be null for it is a required.
            if (valueFactory == null) throw new ArgumentNullException("valueFactory");
            // MethodImplOptions.Synchronized on a static method locks on the type. All three
            // methods therefore run one at a time, which keeps the read-then-write on the
            // dictionary below consistent.
            isNew = false;

            TValue value = default(TValue);
            if (key != null)
            {
                try
                {
                    var repo = Singleton<ConcurrentDictionary<Tuple<TKey, Array>, Tuple<TValue, long>>>.GetInstance(new KeyComparer<TKey>(keyParameters ?? EqualityComparer<TKey>.Default));
                    // This overload always uses the array { 0 }. It therefore shares entries with
                    // the other overloads when they are called without valueParameters.
                    var insideKey = new Tuple<TKey, Array>(key, new object[] { 0 });
                    Tuple<TValue, long> valuePair;
                    if (repo.TryGetValue(insideKey, out valuePair) && valuePair != null)
                    {
                        // A live entry gains one reference and the same instance is returned.
                        if (valuePair.Item1 != null && valuePair.Item2 > 0)
                        {
                            value = valuePair.Item1;
                            repo[insideKey] = new Tuple<TValue, long>(value, valuePair.Item2 + 1);
                        }
                        else
                        {
                            // An entry with a null value or a count of zero or less is removed and
                            // disposed. This call then returns null with isNew false.
                            repo.TryRemove(insideKey, out valuePair);
                            IDisposable disposable = valuePair.Item1 as IDisposable;
                            if (disposable != null)
                            {
                                disposable.Dispose();
                            }
                        }
                    }
                    else
                    {
                        // The factory runs only when no entry exists. A null result is not stored,
                        // and isNew stays false.
                        value = valueFactory();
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
        /// Acquires the mapping for the specified key.
        /// </summary>
        /// <typeparam name="TKey">The type of the key.</typeparam>
        /// <typeparam name="TValue">The type of the value.</typeparam>
        /// <param name="key">The key.</param>
        /// <param name="isNew">The flag that indicates the key mapping has just finished.</param>
        /// <param name="keyParameters">The key parameters.</param>
        /// <param name="valueParameters">The value parameters.</param>
        /// <returns>
        /// The value indicates the specified key mapping, otherwise <c>null</c>.
        /// </returns>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static TValue AcquireMapping<TKey, TValue>(this TKey key, out bool isNew, IEqualityComparer<TKey> keyParameters = null, params object[] valueParameters)
            where TValue : class
        {
            isNew = false;

            TValue value = default(TValue);
            if (key != null)
            {
                try
                {
                    var repo = Singleton<ConcurrentDictionary<Tuple<TKey, Array>, Tuple<TValue, long>>>.GetInstance(new KeyComparer<TKey>(keyParameters ?? EqualityComparer<TKey>.Default));
                    // valueParameters are part of the key and are also the constructor arguments
                    // below. Different arguments therefore give separate shared instances.
                    var insideKey = new Tuple<TKey, Array>(key, valueParameters ?? new object[] { 0 });
                    Tuple<TValue, long> valuePair;
                    if (repo.TryGetValue(insideKey, out valuePair) && valuePair != null)
                    {
                        if (valuePair.Item1 != null && valuePair.Item2 > 0)
                        {
                            value = valuePair.Item1;
                            repo[insideKey] = new Tuple<TValue, long>(value, valuePair.Item2 + 1);
                        }
                        else
                        {
                            repo.TryRemove(insideKey, out valuePair);
                            IDisposable disposable = valuePair.Item1 as IDisposable;
                            if (disposable != null)
                            {
                                disposable.Dispose();
                            }
                        }
                    }
                    else
                    {
                        value = typeof (TValue).CreateInstance(valueParameters) as TValue;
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
        /// Releases the mapping for the specified key.
        /// </summary>
        /// <typeparam name="TKey">The type of the key.</typeparam>
        /// <typeparam name="TValue">The type of the value.</typeparam>
        /// <param name="key">The key.</param>
        /// <param name="keyParameters">The key parameters.</param>
        /// <param name="valueParameters">The value parameters.</param>
        /// <returns>
        /// The value indicates the specified key mapping, otherwise <c>null</c>.
        /// </returns>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static TValue ReleaseMapping<TKey, TValue>(this TKey key, IEqualityComparer<TKey> keyParameters = null, params object[] valueParameters)
            where TValue : class
        {
            TValue value = default(TValue);
            if (key != null)
            {
                try
                {
                    var repo = Singleton<ConcurrentDictionary<Tuple<TKey, Array>, Tuple<TValue, long>>>.GetInstance(new KeyComparer<TKey>(keyParameters ?? EqualityComparer<TKey>.Default));
                    var insideKey = new Tuple<TKey, Array>(key, valueParameters ?? new object[] { 0 });
                    Tuple<TValue, long> valuePair;
                    if (repo.TryGetValue(insideKey, out valuePair) && valuePair != null)
                    {
                        // With a count above 1, the count drops by one and the value is returned.
                        // For example, two acquires followed by one release leave a count of 1.
                        // Releasing at a count of 1 or less removes and disposes the value and
                        // returns null. An unknown key does nothing and returns null.
                        if (valuePair.Item1 != null && valuePair.Item2 > 1)
                        {
                            value = valuePair.Item1;
                            repo[insideKey] = new Tuple<TValue, long>(value, valuePair.Item2 - 1);
                        }
                        else
                        {
                            repo.TryRemove(insideKey, out valuePair);
                            IDisposable disposable = valuePair.Item1 as IDisposable;
                            if (disposable != null)
                            {
                                disposable.Dispose();
                            }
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
