namespace Zenvitor.Infrastructure.FastReflection
{
    /// <summary>
    ///     Represents a strongly-typed cache interface for storing metadata structures indexed by a key.
    /// </summary>
    /// <typeparam name="TKey"> The type of the index key. </typeparam>
    /// <typeparam name="TValue"> The type of the stored values. </typeparam>
    public interface IFastReflectionCache<TKey, TValue>
    {
        /// <summary>
        ///     Gets the values indexed by the given key.
        /// </summary>
        /// <param name="key"> The key to index the desired values. </param>
        /// <returns> The values indexed by the <paramref name="key"/>. </returns>
        TValue Get(TKey key);
    }
}
