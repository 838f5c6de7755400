/*
 * Wraps WeakReference with a typed Target that returns null once the object has been collected, or
 * when the stored object is not a T.
 */
using System;
using System.Runtime.Serialization;

namespace Zenvitor.Utils.VideoGrabber.Infrastructure.Helper
{
    [Serializable]
    internal class WeakReference<T> : WeakReference where T : class
    {
        public WeakReference(T target) : base(target)
        {
        }

        public WeakReference(T target, bool trackResurrection) : base(target, trackResurrection)
        {
        }

        public WeakReference(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }

        public new T Target { get { return base.Target as T;} set { base.Target = value; }}
    }
}
