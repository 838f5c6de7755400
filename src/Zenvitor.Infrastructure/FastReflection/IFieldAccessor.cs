using System.Linq.Expressions;
using System.Runtime;

namespace Zenvitor.Infrastructure.FastReflection
{
    /// <summary>
    ///     Describes an object that provides a strongly-typed get accessor for a field.
    /// </summary>
    public interface IFieldAccessor
    {
        /// <summary>
        ///     Gets the value of the field for the given instance.
        /// </summary>
        /// <param name="instance"> The instance in which the field resides in. If the field is static, just pass <see langword="null" /> . </param>
        /// <returns> The field value. </returns>
        object GetValue(object instance);
    }
}
