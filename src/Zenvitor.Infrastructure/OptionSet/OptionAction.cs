namespace Zenvitor.Infrastructure.OptionSet
{
    /// <summary>
    /// Invoked whenever an Option is encountered while parsing options.
    /// </summary>
    /// <typeparam name="TKey"></typeparam>
    /// <typeparam name="TValue"></typeparam>
    /// <param name="key"></param>
    /// <param name="value"></param>
    public delegate void OptionAction<TKey, TValue>(TKey key, TValue value);
}
