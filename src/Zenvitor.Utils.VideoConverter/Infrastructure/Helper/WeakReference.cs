/*
 * Typed wrapper over WeakReference. Target reads back as T and gives null once the object is
 * collected or when it is not a T.
 */
using System;
using System.Runtime.Serialization;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Helper
{
    /// <summary>
    /// 弱引用
    /// </summary>
    /// <typeparam name="T"></typeparam>
    [Serializable]
    internal class WeakReference<T> : WeakReference
        where T : class
    {
        public WeakReference(T target)
            : base(target)
        {
        }

        public WeakReference(T target, bool trackResurrection)
            : base(target, trackResurrection)
        {
        }

        /// <summary>
        /// Serialization constructor, passed straight to the base class.
        /// </summary>
        public WeakReference(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        public new T Target
        {
            // The as cast gives null both for a collected target and for an object that is not a
            // T.
            get => base.Target as T;
            set => base.Target = value;
        }
    }
}
