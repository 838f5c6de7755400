using System.Linq.Expressions;
using System.Runtime;

namespace Zenvitor.Infrastructure.FastReflection
{
    /// <summary>
    ///     Describes an object that provides a strongly-typed get/set accessor for a property.
    /// </summary>
    public interface IPropertyAccessor
    {
        /// <summary>
        ///     Gets the value of the property for the given instance.
        /// </summary>
        /// <param name="instance"> The instance in which the property resides in. If the property is static, just pass <see langword="null" /> . </param>
        /// <returns> The property value. </returns>
        object GetValue(object instance);

        /// <summary>
        ///     Sets the value of the property for the given instance.
        /// </summary>
        /// <param name="instance"> The instance in which the property resides in. If the property is static, just pass <see langword="null" /> . </param>
        /// <param name="value"> The value to assign to the property. </param>
        void SetValue(object instance, object value);
    }
}
