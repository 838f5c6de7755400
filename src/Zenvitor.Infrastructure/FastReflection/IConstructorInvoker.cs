namespace Zenvitor.Infrastructure.FastReflection
{
    /// <summary>
    ///     Represents the strongly-typed delegate that performs a dynamic constructor call.
    /// </summary>
    public interface IConstructorInvoker
    {
        /// <summary>
        ///     Invokes the constructor using the specified parameters.
        /// </summary>
        /// <param name="parameters"> The parameters to use for the invocation. </param>
        /// <returns> An instance or <see langword="null" /> if the constructor belongs to a value type. </returns>
        object Invoke(params object[] parameters);
    }
}
