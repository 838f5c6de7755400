namespace Zenvitor.Infrastructure.FastReflection
{
    /// <summary>
    ///     Represents a strongly-typed factory for the creation of dynamic delegates for performing fast reflection calls.
    /// </summary>
    /// <typeparam name="TKey"> The type of the key used by the factory </typeparam>
    /// <typeparam name="TValue"> The type of the created value. </typeparam>
    public interface IFastReflectionFactory<TKey, TValue>
    {
        /// <summary>
        ///     Performs the creation of a dynamic reflection delegate that represents a reflection call for the specified <paramref name="key"/>.
        /// </summary>
        /// <param name="key"> The key of the reflection member used for the creation of the delegate. </param>
        /// <returns> A dynamic delegate that performs a reflection call indexed by the given key. </returns>
        TValue Create(TKey key);
    }
}
