/*
 * Keeps one process-wide list of recordings and screenshots and mirrors it into two XML files in
 * the user data folder, one per kind, chosen by each item's FileProperties. Load reads both files
 * on a pool task, drops entries whose files no longer exist, and sorts newest first. Only after
 * that does it subscribe to CollectionChanged, so from then on each add, remove or move starts a
 * background save of both files. AddToList also subscribes to each item's Renamed event, so
 * renaming an item saves too. Mutations, snapshots and the XML writes share one lock object.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Utilities;
using log4net;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using GalaSoft.MvvmLight.Messaging;
using Zenvitor.LightEditorPro;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    internal static class RecordAVFileList
  {
    private static ILog log = LogManager.GetLogger(typeof (RecordAVFile));
    private static readonly string recordFilePath = Path.Combine(AppSettings.UserAppDataDir, "RecordList.xml");
    private static readonly string recordFileDataPath = AppSettings.UserAppDataPath + "\\log\\WXCaptureParam";
    private static readonly string screenshotFilePath = Path.Combine(AppSettings.UserAppDataDir, "ScreenshotList.xml");
    /// <summary>
    /// While true, collection changes skip the automatic save; the batch Remove sets it so that it
    /// can save once at the end.
    /// </summary>
    private static bool suspendAutoSaving = false;
    /// <summary>
    /// Guards changes to _recFileList and the XML writes; Add, the Remove overloads, RemoveAt,
    /// SortBy and both savers take it.
    /// </summary>
    private static object _recFileListMutex = new object();
        public static AsyncObservableCollection<RecordAVFile> tempRecFileList = null;
    private static AsyncObservableCollection<RecordAVFile> _recFileList = new AsyncObservableCollection<RecordAVFile>();

    public static event Action<string> PropertyChanged;

    public static AsyncObservableCollection<RecordAVFile> FileList
    {
      get
      {
        return RecordAVFileList._recFileList;
      }
    }

    private static RecordAVFile[] FileListArray
    {
      get
      {
        // Copies the items under the lock, so callers can enumerate the copy while the list
        // changes.
        lock (RecordAVFileList._recFileListMutex)
          return RecordAVFileList._recFileList.ToArray<RecordAVFile>();
      }
    }

    public static void Add(RecordAVFile file, bool reverse = true, int fIndex = 0)
    {
      if (file == null)
        return;
      // By default the item is inserted at index 0, the top of a newest-first list; with reverse
      // false it is appended instead.
      lock (RecordAVFileList._recFileListMutex)
        RecordAVFileList.AddToList(file, reverse, fIndex);
    }

    public static void Remove(RecordAVFile file)
    {
      if (file == null)
        return;
      // Detaching Renamed first stops a later rename of this object from saving the list.
      file.Renamed -= new EventHandler(RecordAVFileList.OnFileRenamed);
      lock (RecordAVFileList._recFileListMutex)
        RecordAVFileList._recFileList.Remove(file);
    }

    public static void Remove(RecordAVFile file, bool deleteFromDisk)
    {
      if (file == null)
        return;
      file.Renamed -= new EventHandler(RecordAVFileList.OnFileRenamed);
      lock (RecordAVFileList._recFileListMutex)
      {
        // The file goes to the recycle bin before it leaves the list; the removal then triggers
        // the save.
        if (deleteFromDisk)
          FileManager.RemoveFileToRecycleBin(file.FullPath);
        RecordAVFileList._recFileList.Remove(file);
      }
    }

        public static void RemoveAt(RecordAVFile file, int index)
        {
            if (file == null)
                return;
            // Precondition: index is the position of file in the list. Only file's Renamed handler
            // is detached.
            file.Renamed -= new EventHandler(RecordAVFileList.OnFileRenamed);
            lock (RecordAVFileList._recFileListMutex)
                RecordAVFileList._recFileList.RemoveAt(index);
        }

        public static void Remove(IEnumerable<RecordAVFile> files, bool deleteFromDisk)
    {
      if (files == null)
        return;
      // Each removal would otherwise fire CollectionChanged and start two saves; suspending saving
      // lets the batch end with a single save of each file.
      RecordAVFileList.suspendAutoSaving = true;
      try
      {
        lock (RecordAVFileList._recFileListMutex)
        {
          foreach (RecordAVFile file in files)
          {
            RecordAVFileList._recFileList.Remove(file);
            // Only AV files get their .data companion deleted here; the path is built from the
            // file name, as RecordAVFile.Rename builds it.
            if (AppSettings.IsGenerateTampData && file.FileProperties == enumFilePropertity.AVFiles)
            {
              string fileName = Path.GetFileName(file.FullPath);
              FileDirectoryHelper.TryDelFile(RecordAVFileList.recordFileDataPath + "\\" + fileName + ".data");
            }
          }
        }
      }
      finally
      {
        RecordAVFileList.suspendAutoSaving = false;
      }
      // The lists are saved before the disk deletions, so the saved XML no longer names files that
      // are about to go to the recycle bin.
      RecordAVFileList.SaveRecordFileList();
      RecordAVFileList.SaveScreenshotFileList();
      if (!deleteFromDisk)
        return;
      // files is enumerated a second time here, so it must be a stable collection and not a live
      // view of the list.
      foreach (RecordAVFile file in files)
      {
        if (file != null)
          FileManager.RemoveFileToRecycleBin(file.FullPath);
      }
    }

    public static void Sort(SortOrDescByEnum order = SortOrDescByEnum.SortOrdeerByDesc)
    {
      RecordAVFileList.SortBy(SortByEnum.SortByDate, order);
    }

    /// <summary>
    /// Orders the list by creation time, newest first for SortOrdeerByDesc. The items are moved
    /// in place, so bound views keep their items.
    /// </summary>
    public static void SortBy(SortByEnum sortby, SortOrDescByEnum order = SortOrDescByEnum.SortOrdeerByDesc)
    {
      lock (RecordAVFileList._recFileListMutex)
      {
        var sorted = order == SortOrDescByEnum.SortOrdeerByDesc
          ? RecordAVFileList._recFileList.OrderByDescending(f => f.CreateTime).ToList()
          : RecordAVFileList._recFileList.OrderBy(f => f.CreateTime).ToList();
        // Each pass moves sorted[i] to position i; earlier positions are already final. Example:
        // [B, C, A] sorted as [A, B, C] moves A from 2 to 0, after which B and C already sit at 1
        // and 2.
        for (int i = 0; i < sorted.Count; i++)
        {
          int from = RecordAVFileList._recFileList.IndexOf(sorted[i]);
          if (from != i)
            RecordAVFileList._recFileList.Move(from, i);
        }
      }
    }


    private static void OnRecFileListChanged(object sender, NotifyCollectionChangedEventArgs e)
    {
      // Any add, remove or move rewrites both XML files, unless a batch removal has suspended
      // saving.
      if (RecordAVFileList.suspendAutoSaving)
        return;
      RecordAVFileList.Save();
    }

    private static void OnFileRenamed(object sender, EventArgs e)
    {
      // A rename changes the item's path without changing the collection, so the list is saved
      // here.
      RecordAVFileList.Save();
    }

    public static int GetFileIndex(RecordAVFile recordAVFile)
    {
      // Finds the item with the smallest CreateTime that is still later than the given one and
      // returns its index plus one. Example: times 30, 20 and 10 at indexes 0 to 2 with a query
      // time of 15 give 20 at index 1, so the result is 2. When nothing is later, IndexOf(null)
      // gives -1 and the result is 0.
      RecordAVFile recordAvFile = RecordAVFileList.FileListArray.Where<RecordAVFile>(o => o.CreateTime > recordAVFile.CreateTime).OrderBy<RecordAVFile, DateTime>(f => f.CreateTime).FirstOrDefault<RecordAVFile>();
      return RecordAVFileList._recFileList.IndexOf(recordAvFile) + 1;
    }

    public static RecordAVFile FindFile(string filePath)
    {
      foreach (RecordAVFile recordAvFile in RecordAVFileList.FileListArray)
      {
        // Exact, case-sensitive comparison; the first match in list order wins.
        if (recordAvFile.FullPath == filePath)
          return recordAvFile;
      }
      return null;
    }

    public static void UpdateShowMoreUrl(string filePath, string url)
    {
      if (string.IsNullOrEmpty(filePath) || string.IsNullOrEmpty(url))
        return;
            RecordAVFile recordAvFile = RecordAVFileList.FindFile(filePath);
            if (recordAvFile == null)
                return;
      recordAvFile.ShowMoreUrl = url;
      // Changing ShowMoreUrl doesn't alter the collection, so the save has to be requested here.
      RecordAVFileList.Save();
    }

    public static bool AlreadyExist(string filePath)
    {
      // Uses the same exact comparison as FindFile; a null or empty path gives false.
      return !string.IsNullOrEmpty(filePath) && RecordAVFileList.FileListArray.Any<RecordAVFile>(file => filePath == file.FullPath);
    }

    public static async void Load()
    {
      await RecordAVFileList.LoadFileList();
      // Subscribing only after loading means the loaders' own adds and the first sort don't
      // trigger saves. Changes made before loading ends are not saved automatically.
      RecordAVFileList._recFileList.CollectionChanged += new NotifyCollectionChangedEventHandler(RecordAVFileList.OnRecFileListChanged);
    }

    public static void Save()
    {
      RecordAVFileList.SaveRecordFileList();
      RecordAVFileList.SaveScreenshotFileList();
    }

    private static Task LoadFileList()
    {
      // Runs on a pool thread. Screenshots are appended after recordings, and the sort then mixes
      // both kinds by creation time. An exception is logged and leaves whatever had been added so
      // far.
      return Task.Factory.StartNew((Action) (() =>
      {
        try
        {
          RecordAVFileList.LoadRecordFileList();
          RecordAVFileList.LoadScreenshotFileList();
          RecordAVFileList.Sort(SortOrDescByEnum.SortOrdeerByDesc);
          // Reports the item count after loading and sorting.
          BehaviorStatistics.RealTimeSetDataNew("file_list_count", RecordAVFileList.FileList.Count.ToString());
        }
        catch (Exception ex)
        {
          RecordAVFileList.log.ErrorFormat("Error while loading rec file list, {0}.", ex.Message);
        }
      }));
    }

    private static void LoadRecordFileList()
    {
      if (!System.IO.File.Exists(RecordAVFileList.recordFilePath))
        return;
      bool anyMissing = false;
      // Missing attributes arrive as null. The initializer runs after the constructor, so
      // CanOperate and ShowMoreUrl are set on top of its values. ToList builds every object,
      // including its thumbnail load, before any of them is checked for existence.
      using (IEnumerator<RecordAVFile> enumerator = XElement.Load(RecordAVFileList.recordFilePath).Elements().Select((item => new RecordAVFile(item.Attribute("File")?.Value, item.Attribute("Size")?.Value, item.Attribute("Duration")?.Value, item.Attribute("Bitrate")?.Value, item.Attribute("Fps")?.Value, item.Attribute("PicPath")?.Value, item.Attribute("FileRenewName")?.Value, item.Attribute("RecPriority")?.Value) { CanOperate = true, ShowMoreUrl = item.Attribute("ShowMoreUrl")?.Value })).ToList<RecordAVFile>().GetEnumerator())
      {
        while (enumerator.MoveNext())
        {
          RecordAVFile current = enumerator.Current;
          // Entries whose file is gone are logged and left out; any such entry causes the XML to
          // be rewritten without them.
          if (System.IO.File.Exists(current.FullPath))
          {
            // AVFiles triggers no preview load; only ScreenShotFiles does.
            current.FileProperties = enumFilePropertity.AVFiles;
            RecordAVFileList.AddToList(current, false, 0);
          }
          else
          {
            RecordAVFileList.log.InfoFormat("Record file not exist: {0}.", current.FullPath ?? "");
            anyMissing = true;
          }
        }
      }
      if (!anyMissing)
        return;
      RecordAVFileList.SaveRecordFileList();
    }

    private static void LoadScreenshotFileList()
    {
      if (!System.IO.File.Exists(RecordAVFileList.screenshotFilePath))
        return;
      bool anyMissing = false;
      // Screenshots store only path, size and the "W*H" text, so the three-argument constructor is
      // used and nothing else is restored.
      using (IEnumerator<RecordAVFile> enumerator = XElement.Load(RecordAVFileList.screenshotFilePath).Elements().Select((item => new RecordAVFile(item.Attribute("File")?.Value, item.Attribute("Size")?.Value, item.Attribute("Duration")?.Value))).ToList<RecordAVFile>().GetEnumerator())
      {
        while (enumerator.MoveNext())
        {
          RecordAVFile current = enumerator.Current;
          if (System.IO.File.Exists(current.FullPath))
          {
            // Setting ScreenShotFiles loads the preview from the file on the UI dispatcher.
            current.FileProperties = enumFilePropertity.ScreenShotFiles;
            RecordAVFileList.AddToList(current, false, 0);
          }
          else
          {
            RecordAVFileList.log.InfoFormat("Screenshot file not exist: {0}.", current.FullPath ?? "");
            anyMissing = true;
          }
        }
      }
      if (!anyMissing)
        return;
      RecordAVFileList.SaveScreenshotFileList();
    }

    /// <summary>
    /// Saving runs on a pool task and returns at once. The snapshot, the XML (newest entries first)
    /// and the file write all happen under the lock, so overlapping saves never write together and
    /// the last one to write holds the newest snapshot.
    /// </summary>
    private static void SaveRecordFileList()
    {
      Task.Factory.StartNew((Action) (() =>
      {
        try
        {
          // FileListArray takes the same lock again; Monitor locks are reentrant, so this does not
          // block.
          lock (RecordAVFileList._recFileListMutex)
          {
            XElement root = new XElement("Record");
            // Only AV items are written, with the first read of an item's CreateTime possibly
            // touching the disk. Null picture, rename and URL values become empty attributes,
            // because XAttribute rejects a null value. RecPriority is stored as the enum's integer
            // value.
            foreach (RecordAVFile recordAvFile in RecordAVFileList.FileListArray.Where<RecordAVFile>(i => i.FileProperties == enumFilePropertity.AVFiles).OrderByDescending<RecordAVFile, DateTime>(f => f.CreateTime))
              root.Add(new XElement("Item", new XAttribute("File", recordAvFile.FullPath), new XAttribute("Size", recordAvFile.Size), new XAttribute("Duration", recordAvFile.Duration), new XAttribute("RecPriority", (int) recordAvFile.RecPriority), new XAttribute("Bitrate", recordAvFile.Bitrate), new XAttribute("Fps", recordAvFile.Fps), new XAttribute("PicPath", recordAvFile.FilePicName ?? ""), new XAttribute("FileRenewName", recordAvFile.FileRenewName ?? ""), new XAttribute("ShowMoreUrl", recordAvFile.ShowMoreUrl ?? "")));
            XDocument document = new XDocument(new XDeclaration("1.0", "utf-8", "yes"), new object[0]);
            document.Add(root);
            document.Save(RecordAVFileList.recordFilePath);
          }
        }
        catch (Exception ex)
        {
          RecordAVFileList.log.ErrorFormat("Error while saving rec file, {0}.", ex.Message);
        }
      }));
    }

    private static void SaveScreenshotFileList()
    {
      Task.Factory.StartNew((Action) (() =>
      {
        try
        {
          lock (RecordAVFileList._recFileListMutex)
          {
            XElement root = new XElement("Screenshot");
            foreach (RecordAVFile recordAvFile in RecordAVFileList.FileListArray.Where<RecordAVFile>(i => i.FileProperties == enumFilePropertity.ScreenShotFiles).OrderByDescending<RecordAVFile, DateTime>(f => f.CreateTime))
            {
              string duration = recordAvFile.Duration;
              // Duration is null only when the loaded XML lacked that attribute, because the field
              // starts as "". The image is then opened to produce text such as "1920*1080". The
              // value isn't stored back, so it is computed again on every save, and an unreadable
              // image aborts the whole save, which is only logged.
              if (duration == null)
              {
                using (Bitmap bitmap = new Bitmap(recordAvFile.FullPath))
                  duration = bitmap.Width.ToString() + "*" + bitmap.Height.ToString();
              }
              root.Add(new XElement("Item", new XAttribute("File", recordAvFile.FullPath), new XAttribute("Size", recordAvFile.Size), new XAttribute("Duration", duration)));
            }
            XDocument document = new XDocument(new XDeclaration("1.0", "utf-8", "yes"), new object[0]);
            document.Add(root);
            document.Save(RecordAVFileList.screenshotFilePath);
          }
        }
        catch (Exception ex)
        {
          RecordAVFileList.log.ErrorFormat("Error while saving screenshot file, {0}.", ex.Message);
        }
      }));
    }

        private static void AddToList(RecordAVFile file, bool reverse = false, int fIndex = 0)
        {
            if (file == null)
                return;
            // Every call subscribes again, so adding the same object twice makes one rename save
            // twice.
            file.Renamed += new EventHandler(RecordAVFileList.OnFileRenamed);

            // CurrentDispatcher is the calling thread's own dispatcher, created if missing, and
            // Invoke from that thread runs the lambda directly. The add therefore happens on the
            // caller's thread, including the pool thread during loading.
            System.Windows.Threading.Dispatcher.CurrentDispatcher.Invoke(() =>
            {
                // reverse false appends the item; otherwise it is inserted at fIndex, which must
                // lie between 0 and Count.
                if (reverse == false)
                {
                    RecordAVFileList._recFileList.Add(file);
                }
                else
                {
                    RecordAVFileList._recFileList.Insert(fIndex, file);
                }
            });
        }
  }
}
