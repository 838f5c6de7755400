namespace Zenvitor.Infrastructure.FastReflection
{
    /// <summary>
    ///     Represents a strongly-typed invoker for calling a method via  delegate.
    /// </summary>
    public interface IMethodInvoker
    {
        /// <summary>
        ///     Invokes the method for the given instance and parameters.
        /// </summary>
        /// <param name="instance"> The instance in which the method is called on. If the instance is static, just pass <see langword="null" /> . </param>
        /// <param name="parameters"> The parameters to use for the invocation. </param>
        /// <returns> A object containing the return value of the invoked delegate. </returns>
        object Invoke(object instance, params object[] parameters);
    }
}
