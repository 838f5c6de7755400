using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    /// <summary>
    /// Provides file-related extensions
    /// </summary>
    internal static class FileInfoExt
    {
        private static readonly ConcurrentDictionary<string, Tuple<FileSystemWatcher, long>> DirectoryWatchers = new ConcurrentDictionary<string, Tuple<FileSystemWatcher, long>>(StringComparer.OrdinalIgnoreCase);

        #region File Locking

        #region FileInfo

        /// <summary>
        /// Acquires a lock on the specified file via a concurrent load available mapping mechanism to avoid lock and delete collision.
        /// A reference count is maintained on the file lock. 
        /// Do not call this function if ReleaseFileLock was not successful or invoked more than AcquireFileLock.
        /// </summary>
        /// <param name="file">The lock target.</param>
        public static FileStream AcquireFileLock(this FileInfo file)
        {
            // A null FileInfo returns null rather than throwing, so callers must check the result.
            if (file == null)
            {
                return null;
            }

            bool mapCreated;

            // Keyed on the full path with case-insensitive comparison, so differently cased paths
            // to one file share a single mapping and count.
            return ReferenceCountingExt.AcquireMapping<string, FileStream>(file.FullName, out mapCreated, StringComparer.OrdinalIgnoreCase, file.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        }

        /// <summary>
        /// Releases a previously acquired lock on the specified file.
        /// </summary>
        /// <param name="file">The lock target.</param>
        public static FileStream ReleaseFileLock(this FileInfo file)
        {
            if (file == null)
            {
                return null;
            }

            // Uses the same key and comparer as acquisition, so it decrements the same mapping.
            return ReferenceCountingExt.ReleaseMapping<string, FileStream>(file.FullName, StringComparer.OrdinalIgnoreCase, file.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        }

        #endregion FileInfo

        #region string

        /// <summary>
        /// Acquires a lock on the specified file.
        /// </summary>
        /// <param name="file">The lock target.</param>
        public static FileStream AcquireFileLock(this string file)
        {
            // Null or empty paths return null. Other invalid paths throw from the FileInfo
            // constructor.
            return string.IsNullOrEmpty(file) ? null : AcquireFileLock(new FileInfo(file));
        }

        /// <summary>
        /// Releases a previously acquired lock on the specified file.
        /// </summary>
        /// <param name="file">The lock target.</param>
        public static FileStream ReleaseFileLock(this string file)
        {
            return string.IsNullOrEmpty(file) ? null : ReleaseFileLock(new FileInfo(file));
        }

        #endregion string

        #endregion File Locking

        #region File Watching

        #region FileInfo

        /// <summary>
        /// Acquires the associated <see cref="FileSystemWatcher"/> of the <paramref name="file"/> via a concurrent load available mapping mechanism to avoid .NET's internal error on processing notification filters.
        /// A reference count is maintained on the file watcher. 
        /// Do not call this function if ReleaseWatcher was not successful or invoked more than AcquireWatcher.
        /// </summary>
        /// <param name="file">The concerned file.</param>
        /// <param name="notifyFilter">The file change event filter.</param>
        /// <param name="syncObject"></param>
        public static FileSystemWatcher AcquireWatcher(this FileInfo file, NotifyFilters notifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName, ISynchronizeInvoke syncObject = null)
        {
            // A null FileInfo throws here. Unlike the lock methods, there is no null guard.
            DirectoryInfo dir = file.Directory;

            // Directory is null for a root path, and then no watcher is created.
            if (dir != null)
            {
                bool refCounted;

                // Keyed on the file path, but the watcher is created for the containing directory.
                // Two files in one folder therefore get separate watchers.
                FileSystemWatcher watcher = ReferenceCountingExt.AcquireMapping<string, FileSystemWatcher>(file.FullName, out refCounted, StringComparer.OrdinalIgnoreCase, dir.FullName);

                // The filter and sync object are applied only when the flag is set. Otherwise the
                // settings from the earlier acquisition stay in effect.
                if (refCounted && watcher != null)
                {
                    watcher.NotifyFilter = notifyFilter;
                    // When set, events are marshalled through this object, e.g. a Form. When null,
                    // they arrive on thread-pool threads.
                    watcher.SynchronizingObject = syncObject;
                }

                return watcher;
            }

            return null;
        }

        /// <summary>
        /// Releases the associated <see cref="FileSystemWatcher"/> of the <paramref name="file"/>.
        /// </summary>
        /// <param name="file">The concerned file.</param>
        public static FileSystemWatcher ReleaseWatcher(this FileInfo file)
        {
            DirectoryInfo dir = file.Directory;

            if (dir != null)
            {
                // Uses the same key and comparer as AcquireWatcher, so the same mapping is
                // decremented.
                return ReferenceCountingExt.ReleaseMapping<string, FileSystemWatcher>(file.FullName, StringComparer.OrdinalIgnoreCase, dir.FullName);
            }

            return null;
        }

        #endregion FileInfo

        #region string

        /// <summary>
        /// Acquires the associated <see cref="FileSystemWatcher"/> of the <paramref name="file"/>.
        /// </summary>
        /// <param name="file">The concerned file.</param>
        /// <param name="notifyFilter">The file change event filter.</param>
        /// <param name="syncObject"></param>
        public static FileSystemWatcher AcquireWatcher(this string file, NotifyFilters notifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName, ISynchronizeInvoke syncObject = null)
        {
            // Null or empty paths return null without touching the mapping.
            return string.IsNullOrEmpty(file) ? null : AcquireWatcher(new FileInfo(file), notifyFilter, syncObject);
        }

        /// <summary>
        /// Releases the associated <see cref="FileSystemWatcher"/> of the <paramref name="file"/>.
        /// </summary>
        /// <param name="file">The concerned file.</param>
        public static FileSystemWatcher ReleaseWatcher(this string file)
        {
            return string.IsNullOrEmpty(file) ? null : ReleaseWatcher(new FileInfo(file));
        }

        #endregion string

        #endregion File Watching

        #region Utility methods

        /// <summary>
        /// The overwrite flag is used only by the fallback copy. The first move attempt never
        /// overwrites.
        /// </summary>
        public static void MoveTo(this FileInfo file, string destFileName, bool overwrite)
        {
            try
            {
                // Fails if the destination exists or the move is otherwise refused, e.g. a file
                // held open.
                file.MoveTo(destFileName);
            }
            catch
            {
                // Any move failure leads here. If this copy throws, that exception replaces the
                // move's, and the source is left in place.
                file.CopyTo(destFileName, overwrite);
                // The delete runs only after a successful copy, so the data is never lost. If the
                // delete fails, both files remain.
                file.Delete();
            }
        }

        #endregion Utility methods
    }
}
