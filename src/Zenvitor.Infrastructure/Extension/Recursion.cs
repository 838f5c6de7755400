using System;

namespace Zenvitor.Infrastructure.Extension
{
    /// <summary>
    /// The extension for recursion.
    /// </summary>
    internal static class Recursion
    {
        #region Action.

        /// <summary>
        /// Creates the recursion <see cref="Action{T}" />.
        /// </summary>
        /// <typeparam name="T">The first type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T> CreateRecursionAction<T>(this Action<Action<T>, T> f)
        {
            // The handler receives, as its first argument, a delegate that calls the handler
            // again. This lets a lambda recurse without referring to itself by name. The inner
            // delegate is built inside the returned lambda, only when it is called. If it were
            // built outside the lambda, creating it would recurse forever before any call. Each
            // recursion level allocates one new wrapper and adds stack frames, so very deep input
            // can overflow the stack.
            return x => f(f.CreateRecursionAction(), x);
        }

        /// <summary>
        /// Creates the recursion <see cref="Action{T1, T2}" />.
        /// </summary>
        /// <typeparam name="T1">The first type of parameter.</typeparam>
        /// <typeparam name="T2">The second type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T1, T2> CreateRecursionAction<T1, T2>(this Action<Action<T1, T2>, T1, T2> f)
        {
            // This works as the one-parameter form, with both arguments passed unchanged to every
            // level.
            return (x, y) => f(f.CreateRecursionAction(), x, y);
        }

        /// <summary>
        /// Creates the recursion <see cref="Action{T1, T2, T3}" />.
        /// </summary>
        /// <typeparam name="T1">The first type of parameter.</typeparam>
        /// <typeparam name="T2">The second type of parameter.</typeparam>
        /// <typeparam name="T3">The third type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T1, T2, T3> CreateRecursionAction<T1, T2, T3>(this Action<Action<T1, T2, T3>, T1, T2, T3> f)
        {
            // This works as the one-parameter form, with all three arguments passed unchanged to
            // every level.
            return (x, y, z) => f(f.CreateRecursionAction(), x, y, z);
        }

        /// <summary>
        /// Creates the recursion <see cref="Action{T1, T2, T3, T4}" />.
        /// </summary>
        /// <typeparam name="T1">The first type of parameter.</typeparam>
        /// <typeparam name="T2">The second type of parameter.</typeparam>
        /// <typeparam name="T3">The third type of parameter.</typeparam>
        /// <typeparam name="T4">The fourth type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T1, T2, T3, T4> CreateRecursionAction<T1, T2, T3, T4>(
            this Action<Action<T1, T2, T3, T4>, T1, T2, T3, T4> f)
        {
            // This works as the one-parameter form, with all four arguments passed unchanged to
            // every level.
            return (x, y, z, a) => f(f.CreateRecursionAction(), x, y, z, a);
        }

        /// <summary>
        /// Creates the recursion <see cref="Action{T1, T2, T3, T4, T5}" />.
        /// </summary>
        /// <typeparam name="T1">The first type of parameter.</typeparam>
        /// <typeparam name="T2">The second type of parameter.</typeparam>
        /// <typeparam name="T3">The third type of parameter.</typeparam>
        /// <typeparam name="T4">The fourth type of parameter.</typeparam>
        /// <typeparam name="T5">The fifth type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T1, T2, T3, T4, T5> CreateRecursionAction<T1, T2, T3, T4, T5>(
            this Action<Action<T1, T2, T3, T4, T5>, T1, T2, T3, T4, T5> f)
        {
            // This works as the one-parameter form, with all five arguments passed unchanged to
            // every level.
            return (x, y, z, a, b) => f(f.CreateRecursionAction(), x, y, z, a, b);
        }

        /// <summary>
        /// Creates the recursion <see cref="Action{T1, T2, T3, T4, T5, T6}" />.
        /// </summary>
        /// <typeparam name="T1">The first type of parameter.</typeparam>
        /// <typeparam name="T2">The second type of parameter.</typeparam>
        /// <typeparam name="T3">The third type of parameter.</typeparam>
        /// <typeparam name="T4">The fourth type of parameter.</typeparam>
        /// <typeparam name="T5">The fifth type of parameter.</typeparam>
        /// <typeparam name="T6">The sixth type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T1, T2, T3, T4, T5, T6> CreateRecursionAction<T1, T2, T3, T4, T5, T6>(
            this Action<Action<T1, T2, T3, T4, T5, T6>, T1, T2, T3, T4, T5, T6> f)
        {
            // This works as the one-parameter form, with all six arguments passed unchanged to
            // every level.
            return (x, y, z, a, b, c) => f(f.CreateRecursionAction(), x, y, z, a, b, c);
        }

        /// <summary>
        /// Creates the recursion <see cref="Action{T}" />.
        /// </summary>
        /// <typeparam name="T">The first type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T> CreateRecursionAction<T>(this Func<Action<T>, Action<T>> f)
        {
            // In this form f receives the recursive action and returns the body to run. f itself
            // is called again at every level, so f should only build the body and do no other
            // work. Overload resolution picks this form or the one above by the delegate type of
            // f.
            return x => f(f.CreateRecursionAction())(x);
        }

        /// <summary>
        /// Creates the recursion <see cref="Action{T1, T2}" />.
        /// </summary>
        /// <typeparam name="T1">The first type of parameter.</typeparam>
        /// <typeparam name="T2">The second type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T1, T2> CreateRecursionAction<T1, T2>(this Func<Action<T1, T2>, Action<T1, T2>> f)
        {
            // This is the two-argument version of the curried form. f runs once per level.
            return (x, y) => f(f.CreateRecursionAction())(x, y);
        }

        /// <summary>
        /// Creates the recursion <see cref="Action{T1, T2, T3}" />.
        /// </summary>
        /// <typeparam name="T1">The first type of parameter.</typeparam>
        /// <typeparam name="T2">The second type of parameter.</typeparam>
        /// <typeparam name="T3">The third type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T1, T2, T3> CreateRecursionAction<T1, T2, T3>(
            this Func<Action<T1, T2, T3>, Action<T1, T2, T3>> f)
        {
            // This is the three-argument version of the curried form. f runs once per level.
            return (x, y, z) => f(f.CreateRecursionAction())(x, y, z);
        }

        /// <summary>
        /// Creates the recursion <see cref="Action{T1, T2, T3, T4}" />.
        /// </summary>
        /// <typeparam name="T1">The first type of parameter.</typeparam>
        /// <typeparam name="T2">The second type of parameter.</typeparam>
        /// <typeparam name="T3">The third type of parameter.</typeparam>
        /// <typeparam name="T4">The fourth type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T1, T2, T3, T4> CreateRecursionAction<T1, T2, T3, T4>(
            this Func<Action<T1, T2, T3, T4>, Action<T1, T2, T3, T4>> f)
        {
            // This is the four-argument version of the curried form. f runs once per level.
            return (x, y, z, a) => f(f.CreateRecursionAction())(x, y, z, a);
        }

        /// <summary>
        /// Creates the recursion <see cref="Action{T1, T2, T3, T4, T5}" />.
        /// </summary>
        /// <typeparam name="T1">The first type of parameter.</typeparam>
        /// <typeparam name="T2">The second type of parameter.</typeparam>
        /// <typeparam name="T3">The third type of parameter.</typeparam>
        /// <typeparam name="T4">The fourth type of parameter.</typeparam>
        /// <typeparam name="T5">The fifth type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T1, T2, T3, T4, T5> CreateRecursionAction<T1, T2, T3, T4, T5>(
            this Func<Action<T1, T2, T3, T4, T5>, Action<T1, T2, T3, T4, T5>> f)
        {
            // This is the five-argument version of the curried form. f runs once per level.
            return (x, y, z, a, b) => f(f.CreateRecursionAction())(x, y, z, a, b);
        }

        /// <summary>
        /// Creates the recursion <see cref="Action{T1, T2, T3, T4, T5, T6}" />.
        /// </summary>
        /// <typeparam name="T1">The first type of parameter.</typeparam>
        /// <typeparam name="T2">The second type of parameter.</typeparam>
        /// <typeparam name="T3">The third type of parameter.</typeparam>
        /// <typeparam name="T4">The fourth type of parameter.</typeparam>
        /// <typeparam name="T5">The fifth type of parameter.</typeparam>
        /// <typeparam name="T6">The sixth type of parameter.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion action.</returns>
        public static Action<T1, T2, T3, T4, T5, T6> CreateRecursionAction<T1, T2, T3, T4, T5, T6>(
            this Func<Action<T1, T2, T3, T4, T5, T6>, Action<T1, T2, T3, T4, T5, T6>> f)
        {
            // This is the six-argument version of the curried form. f runs once per level.
            return (x, y, z, a, b, c) => f(f.CreateRecursionAction())(x, y, z, a, b, c);
        }

        #endregion

        #region Func.

        /// <summary>
        /// Creates the recursion <see cref="Func{T}" />.
        /// </summary>
        /// <typeparam name="T">The source type of parameter.</typeparam>
        /// <typeparam name="TResult">The type of return value.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion function.</returns>
        public static Func<T, TResult> CreateRecursionFunction<T, TResult>(
            this Func<Func<T, TResult>, Func<T, TResult>> f)
        {
            // f maps the recursive function to its body. For example, with self => n => n <= 1 ? 1
            // : n * self(n - 1), the result turns 5 into 120. The recursive function is built
            // lazily and f runs once per level, as in the action forms.
            return x => f(f.CreateRecursionFunction())(x);
        }

        /// <summary>
        /// Creates the recursion <see cref="Func{T1, T2, TResult}" />.
        /// </summary>
        /// <typeparam name="T1">The source type of first parameter.</typeparam>
        /// <typeparam name="T2">The source type of second parameter.</typeparam>
        /// <typeparam name="TResult">The type of return value.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion function.</returns>
        public static Func<T1, T2, TResult> CreateRecursionFunction<T1, T2, TResult>(
            this Func<Func<T1, T2, TResult>, Func<T1, T2, TResult>> f)
        {
            // This is the two-argument version. Both arguments go unchanged to the body returned
            // by f at each level.
            return (x, y) => f(f.CreateRecursionFunction())(x, y);
        }

        /// <summary>
        /// Creates the recursion <see cref="Func{T1, T2, T3, TResult}" />.
        /// </summary>
        /// <typeparam name="T1">The source type of first parameter.</typeparam>
        /// <typeparam name="T2">The source type of second parameter.</typeparam>
        /// <typeparam name="T3">The source type of third parameter.</typeparam>
        /// <typeparam name="TResult">The type of return value.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion function.</returns>
        public static Func<T1, T2, T3, TResult> CreateRecursionFunction<T1, T2, T3, TResult>(
            this Func<Func<T1, T2, T3, TResult>, Func<T1, T2, T3, TResult>> f)
        {
            // This is the three-argument version. All three arguments go unchanged to the body
            // returned by f at each level.
            return (x, y, z) => f(f.CreateRecursionFunction())(x, y, z);
        }

        /// <summary>
        /// Creates the recursion <see cref="Func{T1, T2, T3, T4, TResult}" />.
        /// </summary>
        /// <typeparam name="T1">The source type of first parameter.</typeparam>
        /// <typeparam name="T2">The source type of second parameter.</typeparam>
        /// <typeparam name="T3">The source type of third parameter.</typeparam>
        /// <typeparam name="T4">The source type of fourth parameter.</typeparam>
        /// <typeparam name="TResult">The type of return value.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion function.</returns>
        public static Func<T1, T2, T3, T4, TResult> CreateRecursionFunction<T1, T2, T3, T4, TResult>(
            this Func<Func<T1, T2, T3, T4, TResult>, Func<T1, T2, T3, T4, TResult>> f)
        {
            // This is the four-argument version. All four arguments go unchanged to the body
            // returned by f at each level.
            return (x, y, z, a) => f(f.CreateRecursionFunction())(x, y, z, a);
        }

        /// <summary>
        /// Creates the recursion <see cref="Func{T1, T2, T3, T4, T5, TResult}" />.
        /// </summary>
        /// <typeparam name="T1">The source type of first parameter.</typeparam>
        /// <typeparam name="T2">The source type of second parameter.</typeparam>
        /// <typeparam name="T3">The source type of third parameter.</typeparam>
        /// <typeparam name="T4">The source type of fourth parameter.</typeparam>
        /// <typeparam name="T5">The source type of fifth parameter.</typeparam>
        /// <typeparam name="TResult">The type of return value.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion function.</returns>
        public static Func<T1, T2, T3, T4, T5, TResult> CreateRecursionFunction<T1, T2, T3, T4, T5, TResult>(
            this Func<Func<T1, T2, T3, T4, T5, TResult>, Func<T1, T2, T3, T4, T5, TResult>> f)
        {
            // This is the five-argument version. All five arguments go unchanged to the body
            // returned by f at each level.
            return (x, y, z, a, b) => f(f.CreateRecursionFunction())(x, y, z, a, b);
        }

        /// <summary>
        /// Creates the recursion <see cref="Func{T1, T2, T3, T4, T5, T6, TResult}" />.
        /// </summary>
        /// <typeparam name="T1">The source type of first parameter.</typeparam>
        /// <typeparam name="T2">The source type of second parameter.</typeparam>
        /// <typeparam name="T3">The source type of third parameter.</typeparam>
        /// <typeparam name="T4">The source type of fourth parameter.</typeparam>
        /// <typeparam name="T5">The source type of fifth parameter.</typeparam>
        /// <typeparam name="T6">The source type of sixth parameter.</typeparam>
        /// <typeparam name="TResult">The type of return value.</typeparam>
        /// <param name="f">The non-recursing handler.</param>
        /// <returns>The recursion function.</returns>
        public static Func<T1, T2, T3, T4, T5, T6, TResult> CreateRecursionFunction<T1, T2, T3, T4, T5, T6, TResult>(
            this Func<Func<T1, T2, T3, T4, T5, T6, TResult>, Func<T1, T2, T3, T4, T5, T6, TResult>> f)
        {
            // This is the six-argument version. All six arguments go unchanged to the body
            // returned by f at each level.
            return (x, y, z, a, b, c) => f(f.CreateRecursionFunction())(x, y, z, a, b, c);
        }
        #endregion
    }
}
