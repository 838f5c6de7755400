using System;
using System.Linq.Expressions;
using System.Reflection;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    /// <summary>
    /// <see cref="T:System.Expression"/> extension class.
    /// </summary>
    internal static class ExpressionExt
    {
        /// <summary>
        /// Extracts the name stored in the expression.
        /// </summary>
        /// <typeparam name="TDelegate">The delegate.</typeparam>
        /// <param name="propertyExpression">The property expression.</param>
        /// <returns>The property name.</returns>
        public static string ExtractPropertyName<TDelegate>(this Expression<TDelegate> propertyExpression)
        {
            // Throws ArgumentNullException or ArgumentException for a null or non-property
            // expression, before the null check below is reached.
            PropertyInfo property = propertyExpression.ExtractProperty();

            // if there is no property found, the passed expression doesn't fit
            if (property == null)
            {
                // The message is a resource-style key passed as literal text, not a looked-up
                // string.
                throw new ArgumentException("PropertySupport_ExpressionNotProperty_Exception", "propertyExpression");
            }

            // find the getter in the type hierarchie
            MethodInfo getMethod = property.GetGetMethod(true);

            // is there no get method?
            if (getMethod == null)
            {
                // GetGetMethod(true) also finds non-public getters. Only a property with no getter
                // at all is rejected.
                throw new ArgumentException("PropertySupport_PropertyNoGet_Exception", "propertyExpression");
            }

            // Returns only the member name, e.g. "Address" for x => x.Customer.Address.
            return property.Name;
        }

        /// <summary>
        /// Extracts the property stored in the expression.
        /// </summary>
        /// <typeparam name="TDelegate">The delegate.</typeparam>
        /// <param name="propertyExpression">The property expression.</param>
        /// <returns></returns>
        /// <exception cref="T:System.ArgumentNullException">if the given expression is <see langword="null" />.</exception>
        /// <exception cref="T:System.ArgumentException">
        /// if the expression doesn't represent propertyname access, i.e. x =&gt; x.MyProperty
        /// .or. if the expression doesn't point to a property, i.e. x =&gt; 5
        /// </exception>
        public static PropertyInfo ExtractProperty<TDelegate>(this Expression<TDelegate> propertyExpression)
        {
            if (propertyExpression == null)
            {
                throw new ArgumentNullException("propertyExpression");
            }

            // A value-type property in an object-returning lambda is wrapped in a Convert node.
            // The cast then yields null, and the expression is rejected.
            var memberExpression = propertyExpression.Body as MemberExpression;

            // the cast didn't work, so there is no simple property name. 
            if (memberExpression == null)
            {
                // Rejects method calls, constants and other non-member bodies, e.g. x => 5.
                throw new ArgumentException("PropertySupport_NotMemberAccessExpression_Exception", "propertyExpression");
            }

            // only use the last name, e.g. Customer.Address => Address
            var propertyInfo = memberExpression.Member as PropertyInfo ;

            // Fields are member expressions too. They fail here because the member is not a
            // PropertyInfo.
            if (propertyInfo == null)
            {
                throw new ArgumentException("PropertySupport_ExpressionNotProperty_Exception", "propertyExpression");
            }

            return propertyInfo;
        }
    }
}
