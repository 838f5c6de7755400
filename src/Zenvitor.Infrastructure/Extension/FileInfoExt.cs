/*
 * Extension methods on FileInfo and on path strings that share reference-counted per-path
 * resources: read-only FileStream locks and FileSystemWatchers, both stored through
 * ReferenceCountingExt under the file's full path compared case-insensitively. Each Acquire call
 * should be matched by a Release call with the same path, so that the stored entry's count stays
 * balanced. The file also guesses a file's text encoding and moves a file with a copy-and-delete
 * fallback.
 */
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;

namespace Zenvitor.Infrastructure.Extension
{
    public static class FileInfoExt
    {
        private static readonly ConcurrentDictionary<string, Tuple<FileSystemWatcher, long>> DirectoryWatchers;

        static FileInfoExt()
        {
            DirectoryWatchers = new ConcurrentDictionary<string, Tuple<FileSystemWatcher, long>>(StringComparer.OrdinalIgnoreCase);
        }

        #region FileLock

        /// <summary>
        /// The trailing arguments match FileStream's path, mode, access and share parameters, so
        /// the file must already exist (FileMode.Open), and other readers can still open it while
        /// writers are blocked.
        /// </summary>
        public static FileStream AcquireFileLock(this FileInfo file)
        {
            if (file == null) {
                return null;
            }
            bool notExist;
            return ReferenceCountingExt.AcquireMapping<string, FileStream>(file.FullName, out notExist, StringComparer.OrdinalIgnoreCase, file.FullName, FileMode.Open, FileAccess.Read, FileShare.Read);
        }
        /// <summary>
        /// Release must pass the same key, comparer and arguments as AcquireFileLock so that it
        /// finds the same entry.
        /// </summary>
        public static FileStream ReleaseFileLock(this FileInfo file, bool destroy = false)
        {
            if (file == null) {
                return null;
            }
            return ReferenceCountingExt.ReleaseMapping<string, FileStream>(file.FullName, destroy, StringComparer.OrdinalIgnoreCase, file.FullName, FileMode.Open, FileAccess.Read, FileShare.Read);
        }
        /// <summary>
        /// Null or empty strings return null; other strings become a FileInfo, so a relative path
        /// resolves against the current directory.
        /// </summary>
        public static FileStream AcquireFileLock(this string file)
        {
            if (string.IsNullOrEmpty(file))
            {
                return null;
            }
            return AcquireFileLock(new FileInfo(file));
        }
        public static FileStream ReleaseFileLock(this string file, bool destroy = false)
        {
            if (string.IsNullOrEmpty(file)) {
                return null;
            }
            return ReleaseFileLock(new FileInfo(file),destroy);
        }

        #endregion

        #region FileWatcher

        /// <summary>
        /// The entry is keyed by the file's full path but built from its directory path, so two
        /// files in one folder get separate watchers. The filter and sync object are applied only
        /// when notExist reports a new entry; later callers get the existing watcher with its first
        /// settings.
        /// </summary>
        public static FileSystemWatcher AcquireWatcher(this FileInfo file, NotifyFilters notifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName,ISynchronizeInvoke syncObject = null)
        {
            var dname = file.Directory;
            if (dname == null) {
                return null;
            }
            bool notExist;
            var watcher = ReferenceCountingExt.AcquireMapping<string, FileSystemWatcher>(
                file.FullName, out notExist, StringComparer.OrdinalIgnoreCase, dname.FullName);
            if (notExist && watcher != null) {
                watcher.NotifyFilter = notifyFilter;
                watcher.SynchronizingObject = syncObject;
            }
            return watcher;
        }
        public static FileSystemWatcher ReleaseWatcher(this FileInfo file, bool destroy = false)
        {
            var dname = file.Directory;
            if (dname == null) {
                return null;
            }
            return ReferenceCountingExt.ReleaseMapping<string, FileSystemWatcher>(
                file.FullName, destroy, StringComparer.OrdinalIgnoreCase, dname.FullName);
        }
        public static FileSystemWatcher AcquireWatcher(this string file, NotifyFilters notifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName,ISynchronizeInvoke syncObject = null)
        {
            if (string.IsNullOrEmpty(file))
            {
                return null;
            }
            return AcquireWatcher(new FileInfo(file),notifyFilter,syncObject);
        }
        public static FileSystemWatcher ReleaseWatcher(this string file, bool destroy = false)
        {
            if (string.IsNullOrEmpty(file)) {
                return null;
            }
            return ReleaseWatcher(new FileInfo(file), destroy);
        }
        #endregion

        #region Encoding
        public static Encoding GuessTextEncoding(this FileInfo file)
        {
            return GuessTextEncoding(file, Encoding.Default);
        }

        /// <summary>
        /// Any failure to open or read the file, such as a missing file or denied access, yields
        /// defaultEncoding instead of an exception.
        /// </summary>
        public static Encoding GuessTextEncoding(this FileInfo file, Encoding defaultEncoding)
        {
            try
            {
                using (var fs = file.OpenRead())
                {
                    return fs.GuessTextEncoding(defaultEncoding);
                }
            }
            catch { }
            return defaultEncoding;
        }
        #endregion

        /// <summary>
        /// The call inside resolves to the instance FileInfo.MoveTo, so this does not recurse. If
        /// the move throws, for example because the destination exists, the file is copied with the
        /// given overwrite flag and the source is then deleted. A failed copy throws and leaves the
        /// source in place.
        /// </summary>
        public static void MoveTo(this FileInfo file, string destFileName, bool overwrite)
        {
            try
            {
                file.MoveTo(destFileName);
            }
            catch
            {
                file.CopyTo(destFileName, overwrite);
                file.Delete();
            }
        }
    }
}
