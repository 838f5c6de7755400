using System;
using System.Threading;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Helper
{
    // Class to provide the Singleton pattern with multithreaded support.
    /// <summary>
    /// 为单例类提供多线程安全类
    /// </summary>
    /// <typeparam name="T"></typeparam>
    internal static class Singleton<T>
        where T : class
    {
        /// <summary>
        /// Read and written only under Lock; every public path reaches it through the read or write
        /// lock.
        /// </summary>
        private static volatile T _instance;

        private static readonly ReaderWriterLockSlim
            Lock = new ReaderWriterLockSlim();

        /// <summary>
        /// Gets if the singleton instance has been created.
        /// </summary>
        public static bool HasInstance => InterGetInstance() != null;

        /// <summary>
        /// Gets the instance of this Singleton (read only).
        /// </summary>
        public static T Instance => GetInstance();

        /// <summary>
        /// Gets the instance of this Singleton with parameters.
        /// </summary>
        /// <param name="parameters">The singleton constructor parameters.</param>
        public static T GetInstance(params object[] parameters)
        {
            // Fast path takes only the read lock; the write lock is taken just when no instance
            // exists yet.
            var temp = InterGetInstance();
            if(temp == null)
                temp = CreateInstance(parameters);
            return temp;
        }

        /// <summary>
        /// Release the Singleton instance.
        /// </summary>
        /// <param name="dispose">Whether to call the target's IDispose.Dispost() method to release unmanaged resources.</param>
        public static void Release(bool dispose = true)
        {
            Lock.EnterWriteLock();
            IDisposable disposable = null;

            try
            {
                // The reference is swapped out under the write lock, and Dispose runs after the
                // lock is released. A slow Dispose therefore does not block readers, and later
                // callers see null and build a fresh instance.
                disposable = _instance as IDisposable;
                _instance = null;
            }
            finally
            {
                Lock.ExitWriteLock();
            }

            //首先重置引用，然后再释放。因为Dispose这部分不耗资源，因此移到Lock以外执行，提高性能。
            if(dispose)
                // ReSharper disable once UseNullPropagation
                if(disposable != null)
                    disposable.Dispose();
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
                // Checked again under the write lock because another thread may have created the
                // instance after our read. Only the first creator's parameters take effect; later
                // parameters are ignored.
                if(_instance == null)
                    _instance = typeof(T).CreateInstance(parameters) as T;
            }
            catch
            {
            }
            finally
            {
                Lock.ExitWriteLock();
            }

            // Read again through the read lock, so a caller whose creation attempt lost the race
            // still gets the winner's instance.
            return InterGetInstance();
        }
    }
}
