/*
 * Wraps console tracing and shell or dialog actions as observables for reactive pipelines. Spy
 * decorates a source with thread-tagged log lines. The other methods defer their work until
 * subscription and run it as a task that yields one value. The dialog methods create that task on
 * the synchronization context current at subscription and subscribe on the first open form, so the
 * dialog runs on that form's UI thread.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reactive;
using System.Reactive.Disposables;
using System.Reactive.Linq;
using System.Reactive.Subjects;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension {
    public static class RxExt {
        /// <summary>
        /// Logs when Spy is called, on each subscription, on every notification and on disposal,
        /// each line tagged with opName (default "IObservable") and the managed thread id;
        /// notifications reach the subscriber unchanged.
        /// </summary>
        public static IObservable<T> Spy<T>(this IObservable<T> source, string opName = null) {
            opName = opName ?? "IObservable";
            Console.WriteLine("{0}: Observable obtained on Thread: {1}", opName, Thread.CurrentThread.ManagedThreadId);

            return Observable.Create<T>(obs => {
                Console.WriteLine("{0}: Subscribed to on Thread: {1}", opName, Thread.CurrentThread.ManagedThreadId);

                try {
                    var subscription = source.Do(
                            x => Console.WriteLine("{0}: OnNext({1}) on Thread: {2}", opName, x, Thread.CurrentThread.ManagedThreadId),
                            ex => Console.WriteLine("{0}: OnError({1}) on Thread: {2}", opName, ex, Thread.CurrentThread.ManagedThreadId),
                            () => Console.WriteLine("{0}: OnCompleted() on Thread: {1}", opName, Thread.CurrentThread.ManagedThreadId))
                        .Subscribe(obs);

                    // Disposing the result disposes the source subscription and then writes the
                    // cleanup line.
                    return new CompositeDisposable(subscription, Disposable.Create(() => Console.WriteLine("{0}: Cleaned up on Thread: {1}", opName, Thread.CurrentThread.ManagedThreadId)));
                }
                finally {
                    // Runs whether Subscribe returns or throws, so this line marks the end of the
                    // subscribe call, not of the sequence.
                    Console.WriteLine("{0}: Subscription completed.", opName);
                }
            });
        }

        public static IObservable<Unit> OpenUrl(string url) {
            // Defer gives each subscription its own task; a blank url still yields one Unit
            // without opening anything.
            return Observable.Defer(() => Observable.FromAsync(() => Task.Factory.StartNew(() => {
                if (!string.IsNullOrWhiteSpace(url))
                    url.OpenUrl();
            })));
        }

        public static IObservable<Unit> OpenFolder(string dir) {
            return Observable.Defer(() => Observable.FromAsync(() => Task.Factory.StartNew(() => {
                // A missing directory is skipped silently, and the sequence still emits one Unit.
                if (Directory.Exists(dir))
                    PathExt.OpenFolderAndSelectFiles(dir);
            })));
        }

        public static IObservable<string> GetFolderPath(this string initialDirectory, string description = null) {
            // FromCurrentSynchronizationContext is read when the task is created during
            // subscription, and SubscribeOn puts that subscription on the first open form's
            // thread, so the dialog shows on the UI thread. First() runs when this method is
            // called and throws if no form is open. A dialog not confirmed yields an empty string.
            return Observable.Defer(() => Observable.FromAsync(() => Task.Factory.StartNew(() => {
                var dialog = new FolderBrowserDialog {SelectedPath = initialDirectory, Description = description};
                return dialog.ShowDialog() != DialogResult.OK ? string.Empty : dialog.SelectedPath;
            }, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.FromCurrentSynchronizationContext()))).SubscribeOn(Application.OpenForms.OfType<Control>().First());
        }

        public static IObservable<string[]> GetOpenFilePaths(this string filter, bool multiSelect = true) {
            return Observable.Defer(() => Observable.FromAsync(() => Task.Factory.StartNew(() => {
                var dialog = new OpenFileDialog
                {
                    Filter = filter,
                    Multiselect = multiSelect,
                    CheckFileExists = true
                };

                // A dialog not confirmed yields an empty array rather than no value.
                return dialog.ShowDialog() != DialogResult.OK ? new string[] { } : dialog.FileNames;
            }, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.FromCurrentSynchronizationContext()))).SubscribeOn(Application.OpenForms.OfType<Control>().First());
        }

        public static IObservable<KeyValuePair<FileInfo, string>> GetSaveAsFilePath(string filter = null, string newFilename = null, FileInfo oldFile = null, bool overwritePrompt = true) {
            // The extension and default file name come from oldFile and are fixed when this method
            // is called, not at subscription.
            string ext = oldFile == null ? null : oldFile.Extension;
            if (string.IsNullOrEmpty(newFilename) && oldFile != null)
                newFilename = oldFile.Name;

            int filterIndex = 0;
            // FilterIndex is 1-based, so the match's position among the pattern entries (the odd
            // items of the |-split filter) is incremented; e.g. "Video|*.mp4;*.mkv|Audio|*.mp3"
            // with extension .mp3 matches the second pattern entry and gives 2. No filter, no
            // extension or no match leaves 0.
            if (!string.IsNullOrEmpty(filter) && !string.IsNullOrEmpty(ext)) {
                var r = filter.Split("|".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Where((s, i) => (i % 2) == 1)
                    .Select((s, i) => new {s, i}).FirstOrDefault(item => item.s.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Any(s => s.EndsWith(ext, StringComparison.OrdinalIgnoreCase)));
                if (r != null)
                    filterIndex = r.i + 1;
            }

            return Observable.Defer(() => Observable.FromAsync(() => Task.Factory.StartNew(() => {
                var dialog = new SaveFileDialog
                {
                    Filter = filter,
                    FilterIndex = filterIndex,
                    FileName = newFilename,
                    DefaultExt = ext,
                    OverwritePrompt = overwritePrompt,
                    InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                };

                // The key is the oldFile passed in, null included; the value is the chosen path,
                // or an empty string when the dialog is not confirmed.
                return new KeyValuePair<FileInfo, string>(oldFile, dialog.ShowDialog() == DialogResult.OK ? dialog.FileName : string.Empty);
            }, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.FromCurrentSynchronizationContext()))).SubscribeOn(Application.OpenForms.OfType<Control>().First());
        }
    }
}
