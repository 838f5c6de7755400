using System;
using System.Reflection;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    /// <summary>
    /// The runtime extension.
    /// </summary>
    internal static class RuntimeExt
    {
        /// <summary>
        /// These wrappers add optional and params forms to the reflection calls and throw whatever
        /// those calls throw. Inside each wrapper, the framework's instance method is chosen over
        /// this extension method, so the wrapper does not call itself.
        /// A member this runtime lacks (null info, as on Mono) reads as null and invokes nothing.
        /// </summary>
        public static object Invoke(this ConstructorInfo info, params object[] parameters)
        {
            return info.Invoke(parameters);
        }

        public static object Invoke(this MethodInfo info, object instance = null, params object[] parameters)
        {
            return info?.Invoke(instance, parameters);
        }

        public static object GetValue(this FieldInfo info, object instance = null)
        {
            return info?.GetValue(instance);
        }

        public static void SetValue(this FieldInfo info, object instance, object value)
        {
            info.SetValue(instance, value);
        }

        public static object GetValue(this PropertyInfo info, object instance = null, params object[] index)
        {
            return info.GetValue(instance, index);
        }

        public static void SetValue(this PropertyInfo info, object instance, object value, params object[] index)
        {
            info.SetValue(instance, value, index);
        }

        /// <summary>
        /// Invokes the instance method with no exceptions.
        /// </summary>
        /// <param name="methodName">Name of the method.</param>
        /// <param name="target">The target object.</param>
        /// <param name="args">The arguments for method invocation.</param>
        /// <returns>A <see cref="Object" /> containing the return value of the invoked method</returns>
        public static object InvokeMethod(this string methodName, object target, params object[] args)
        {
            try
            {
                // Public and non-public instance methods are found by name. Any failure returns
                // null, so a null result cannot be told apart from a method that returned null.
                // Such failures include a null target, a missing or ambiguous member, or an
                // exception thrown by the method itself.
                return target.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public, null, target, args);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Invokes the static method with no exceptions.
        /// </summary>
        /// <param name="methodName">Name of the method.</param>
        /// <param name="targetType">Type of the target.</param>
        /// <param name="args">The arguments for method invocation.</param>
        /// <returns>A <see cref="Object" /> containing the return value of the invoked method</returns>
        public static object InvokeStaticMethod(this string methodName, Type targetType, params object[] args)
        {
            try
            {
                // This is the static form. A null targetType also returns null.
                return targetType.InvokeMember(methodName, BindingFlags.InvokeMethod | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Public, null, null, args);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Invokes the get field of an instance with no exceptions.
        /// </summary>
        /// <param name="methodName">Name of the method.</param>
        /// <param name="target">The target object.</param>
        /// <param name="args">The arguments for method invocation.</param>
        /// <returns>A <see cref="Object" /> containing the return value of the invoked method</returns>
        public static object InvokeGetField(this string methodName, object target, params object[] args)
        {
            try
            {
                // Public and non-public instance fields are read by name, and any failure returns
                // null.
                return target.GetType().InvokeMember(methodName, BindingFlags.GetField | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public, null, target, args);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Invokes the get field of a type with no exceptions.
        /// </summary>
        /// <param name="methodName">Name of the method.</param>
        /// <param name="targetType">Type of the target.</param>
        /// <param name="args">The arguments for method invocation.</param>
        /// <returns>A <see cref="Object" /> containing the return value of the invoked method</returns>
        public static object InvokeStaticGetField(this string methodName, Type targetType, params object[] args)
        {
            try
            {
                // Public and non-public static fields are read by name, and any failure returns
                // null.
                return targetType.InvokeMember(methodName, BindingFlags.GetField | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Public, null, null, args);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Invokes the get property of an instance with no exceptions.
        /// </summary>
        /// <param name="methodName">Name of the method.</param>
        /// <param name="target">The target object.</param>
        /// <param name="args">The arguments for method invocation.</param>
        /// <returns>A <see cref="Object" /> containing the return value of the invoked method</returns>
        public static object InvokeGetProperty(this string methodName, object target, params object[] args)
        {
            try
            {
                // args are passed to the property getter, so they are needed only for indexed
                // properties. Any failure returns null.
                return target.GetType().InvokeMember(methodName, BindingFlags.GetProperty | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public, null, target, args);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Invokes the get property of a type with no exceptions.
        /// </summary>
        /// <param name="methodName">Name of the method.</param>
        /// <param name="targetType">Type of the target.</param>
        /// <param name="args">The arguments for method invocation.</param>
        /// <returns>A <see cref="Object" /> containing the return value of the invoked method</returns>
        public static object InvokeStaticGetProperty(this string methodName, Type targetType, params object[] args)
        {
            try
            {
                // This is the static form of the property read. Any failure, including a null
                // targetType, returns null.
                return targetType.InvokeMember(methodName, BindingFlags.GetProperty | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Public, null, null, args);
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
