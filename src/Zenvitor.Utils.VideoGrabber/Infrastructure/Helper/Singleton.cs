/*
 * Keeps one lazily created instance of T per type argument, guarded by a reader-writer lock: reads
 * take the read lock, while creation and release take the write lock. The first successful
 * GetInstance call fixes the instance. Later calls ignore their parameters until Release clears
 * it.
 */
using System;
using System.Threading;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoGrabber.Infrastructure.Helper
{
    internal static class Singleton<T> where T : class
    {
        private static readonly ReaderWriterLockSlim Lock = new ReaderWriterLockSlim();
        private static volatile T _instance;

        public static T Instance => GetInstance();

        public static bool HasInstance => InterGetInstance() != null;

        /// <summary>
        /// Checks under the read lock first, and takes the write lock only when no instance exists
        /// yet.
        /// </summary>
        public static T GetInstance(params object[] parameters)
        {
            var ins = InterGetInstance();
            if (ins == null)
            {
                ins = CreateInstance(parameters);
            }
            return ins;
        }

        public static void Release(bool dispose = true)
        {
            Lock.EnterWriteLock();
            // The old instance is captured under the write lock and disposed after the lock is
            // freed, so Dispose never runs while the lock is held.
            var disposable = _instance as IDisposable;
            try
            {
                _instance = default(T);
            }
            finally
            {
                Lock.ExitWriteLock();
            }
            if (dispose && disposable != null)
            {
                disposable.Dispose();
            }
        }

        private static T InterGetInstance()
        {
            Lock.EnterReadLock();
            try
            {
                return _instance;
            }
            finally
            {
                Lock.ExitReadLock();
            }
        }

        private static T CreateInstance(params object[] parameters)
        {
            Lock.EnterWriteLock();
            try
            {
                // Rechecked because another thread may have created the instance between the read
                // check and getting the write lock.
                if (_instance == null)
                {
                    // If construction throws, the exception is swallowed, the field stays null,
                    // and the caller receives null.
                    _instance = typeof(T).CreateInstance(parameters) as T;
                }
            }
            catch
            {
                //ignore
            }
            finally
            {
                Lock.ExitWriteLock();
            }

            return InterGetInstance();
        }
    }
}
