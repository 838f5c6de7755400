/*
 * Holds one recorded video, audio clip or screenshot as a bindable item: setting FullPath splits
 * the path into directory, name, title and extension, and most setters raise PropertyChanged only
 * when the value really changes. Preview images are built on the UI dispatcher: a video thumbnail
 * whenever FilePicName is set, a fixed audio icon whenever IsAudio is read with an audio
 * extension, and a screenshot preview when FileProperties becomes ScreenShotFiles. Renaming
 * through FileTitle moves the file on disk, may move its .data companion, and then raises Renamed,
 * which RecordAVFileList uses to save itself. One constructor reads media details from the file
 * itself, and the others take them as strings read from the saved XML.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;
using Zenvitor.Utils.Record;
using GalaSoft.MvvmLight.Messaging;
using log4net;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace Zenvitor.ScreenRecorderPro3.Models
{
  internal class RecordAVFile : INotifyPropertyChanged, IFileItem
  {
    /// <summary>
    /// Folder of per-recording companions named "&lt;recording file name&gt;.data"; Rename moves
    /// the one that matches the old name.
    /// </summary>
    private static readonly string recordFileDataPath = AppSettings.UserAppDataPath + "\\log\\WXCaptureParam";
    private ILog log = LogManager.GetLogger(typeof (RecordAVFile));
    private enumFilePropertity fileProperties;
    /// <summary>
    /// long.MinValue stays until a constructor or caller sets a real size.
    /// </summary>
    private long size = long.MinValue;
    private string duration = "";
    private bool isSelected;
    private bool isInput;
    private string inputFileName = "";
    private string directory = "";
    private string fileName = "";
    private bool fileNameVisibility = true;
    private string fileTile = "";
    private string fileExt = "";
    private bool canOperate = false;
    private string fullPath = "";
    /// <summary>
    /// DateTime.MaxValue means not read yet; CreateTime fills it on the first successful read and
    /// keeps it after that.
    /// </summary>
    private DateTime createTime = DateTime.MaxValue;
    private string uploadContent = Localization.Localization.Get("ToShowMore");
    private string showMoreUrl;
    private string filePicName = "";
    private string fileRenewName = "";
    private ImageSource filePicSource;

    public MaterialType FileType
    {
      get
      {
        // Audio is decided by extension alone, so an audio extension wins over FileProperties; a
        // video needs AVFiles plus a non-audio extension, and everything else is None. Reading
        // IsAudio here also resets FilePicSource for audio files.
        if (!IsAudio && FileProperties == enumFilePropertity.AVFiles)
          return MaterialType.Video;
        if (IsAudio)
          return MaterialType.Audio;
        return FileProperties == enumFilePropertity.ScreenShotFiles ? MaterialType.Picture : MaterialType.None;
      }
    }

    public enumFilePropertity FileProperties
    {
      get
      {
        return this.fileProperties;
      }
      set
      {
        if (this.fileProperties == value)
          return;
        this.fileProperties = value;
        this.PropertyChanged(this, new PropertyChangedEventArgs("FileProperties"));
        // Becoming ScreenShotFiles loads the preview from FullPath, so the path must be set first,
        // as both list loaders do.
        if (this.fileProperties != enumFilePropertity.ScreenShotFiles)
          return;
        this.SetScreenshotSource();
      }
    }

    public long Size
    {
      get
      {
        return this.size;
      }
      set
      {
        if (this.size == value)
          return;
        this.size = value;
        this.PropertyChanged(this, new PropertyChangedEventArgs("Size"));
      }
    }

    public string Duration
    {
      get
      {
        return this.duration;
      }
      set
      {
        if (!(this.duration != value))
          return;
        this.duration = value;
        this.PropertyChanged(this, new PropertyChangedEventArgs("Duration"));
      }
    }

    public bool IsSelected
    {
      get
      {
        return this.isSelected;
      }
      set
      {
        if (this.isSelected == value)
          return;
        this.isSelected = value;
        this.PropertyChanged(this, new PropertyChangedEventArgs("IsSelected"));
      }
    }

    public bool IsInput
    {
      get
      {
        return this.isInput;
      }
      set
      {
        if (this.isInput == value)
          return;
        this.isInput = value;
        this.PropertyChanged(this, new PropertyChangedEventArgs("IsInput"));
      }
    }

    public string InputFileName
    {
      get
      {
        return this.inputFileName;
      }
      set
      {
        if (!(this.inputFileName != value))
          return;
        this.inputFileName = value;
        this.PropertyChanged(this, new PropertyChangedEventArgs("InputFileName"));
      }
    }

    public string Directory
    {
      get
      {
        return this.directory;
      }
    }

    public string FileName
    {
      get
      {
        return this.fileName;
      }
    }

    public bool FileNameVisibility
    {
      get
      {
        return this.fileNameVisibility;
      }
      set
      {
        this.fileNameVisibility = value;
      }
    }

    public string FileTitle
    {
      get
      {
        return this.fileTile;
      }
      set
      {
        string cleanTitle = FileNameHelper.RemoveErrorChars(value);
        // The title is cleaned first; nothing happens when the current title is empty (no path set
        // yet), when the cleaned title equals it, or when the move fails. Only a completed rename
        // raises the notifications and Renamed.
        if (string.IsNullOrEmpty(this.fileTile) || !(this.fileTile != cleanTitle) || !this.Rename(cleanTitle))
          return;
        this.PropertyChanged(this, new PropertyChangedEventArgs("FileTitle"));
        this.PropertyChanged(this, new PropertyChangedEventArgs("FileName"));
        // Renamed lets the owning list persist the new path.
        this.Renamed(this, EventArgs.Empty);
      }
    }

    public string FileExt
    {
      get
      {
        return this.fileExt;
      }
    }

    public bool CanOperate
    {
      get
      {
        return this.canOperate;
      }
      set
      {
        if (this.canOperate == value)
          return;
        this.canOperate = value;
        this.PropertyChanged(this, new PropertyChangedEventArgs("CanOperate"));
        // FileName is re-announced as well, so bindings that depend on both values refresh when
        // CanOperate flips.
        this.PropertyChanged(this, new PropertyChangedEventArgs("FileName"));
      }
    }

    public string FullPath
    {
      get
      {
        return this.fullPath;
      }
      set
      {
        // Only a different path triggers the split; FullPath itself raises no notification, only
        // FileName through SetDirAndName.
        if (!(this.fullPath != value))
          return;
        this.fullPath = value;
        this.SetDirAndName();
      }
    }

    public DateTime CreateTime
    {
      get
      {
        if (this.createTime == DateTime.MaxValue)
        {
          try
          {
            this.createTime = new FileInfo(this.FullPath).CreationTime;
            // For a path that doesn't exist, the current time is used, so the item sorts as
            // newest. An exception leaves MaxValue in place, so the next read tries again.
            if (!this.Exists)
              this.createTime = DateTime.Now;
          }
          catch
          {
          }
        }
        return this.createTime;
      }
    }

    public bool Exists
    {
      get
      {
        return System.IO.File.Exists(this.FullPath);
      }
    }

    public bool IsAudio
    {
      get
      {
        // The comparison ignores case and uses the extension without a dot, as Rename also builds
        // it. Any read with an audio extension calls SetAudioSource, which blocks on the UI
        // dispatcher; FileType and UploadContent read this property too.
        bool isAudio = RecordModel.AudioFileFormats.Any<string>(format => string.Compare(format, this.FileExt, true) == 0);
        if (isAudio)
          this.SetAudioSource();
        return isAudio;
      }
    }

    public string UploadContent
    {
      get
      {
        return !this.IsAudio ? Localization.Localization.Get("ToShowMore") : Localization.Localization.Get("ToFTP");
      }
    }

    public string YoutubeUrl { get; set; }

    public string FtpUrl { get; set; }

    public string ShowMoreUrl
    {
      get
      {
        return this.showMoreUrl;
      }
      set
      {
        if (!(this.showMoreUrl != value))
          return;
        this.showMoreUrl = value;
        this.PropertyChanged(this, new PropertyChangedEventArgs("ShowMoreUrl"));
      }
    }

    public TextBox InputTextbox { get; set; }

    public string Vcodec { get; set; }

    public string Acodec { get; set; }

    public double FileWidth { get; set; }

    public double FileHeight { get; set; }

    public int RecMode
    {
      get
      {
        // Able maps to 2 and BestFulency to 0; any other priority, including the default
        // BestQuality, maps to 1.
        if (this.RecPriority != enumPriority.Able)
          return this.RecPriority != enumPriority.BestFulency ? 1 : 0;
        return 2;
      }
    }

    public long Bitrate { get; set; } = 4000;

    public float Fps { get; set; } = 24f;

    public enumPriority RecPriority { get; set; } = enumPriority.BestQuality;

    public string FilePicName
    {
      get
      {
        return this.filePicName;
      }
      set
      {
        this.filePicName = value;
        // Every assignment, even of the same name, reloads FilePicSource on the UI thread; an
        // empty name shows the black placeholder.
        this.SetVideoSource();
      }
    }

    public ImageSource FilePicSource
    {
      get
      {
        return this.filePicSource;
      }
      set
      {
        this.filePicSource = value;
      }
    }

    public VideoInfo VideoInfo { get; set; }

    public string FileRenewName
    {
      get
      {
        return this.fileRenewName;
      }
      set
      {
        this.fileRenewName = value;
        this.PropertyChanged(this, new PropertyChangedEventArgs("FileRenewName"));
      }
    }

    /// <summary>
    /// Both events start with an empty handler, so they can be raised without a null check.
    /// </summary>
    public event EventHandler Renamed = (a, c) => {};

    public event PropertyChangedEventHandler PropertyChanged = (a, c) => {};

    public RecordAVFile()
    {
    }

    public RecordAVFile(string path, bool readMediaInfo = false)
    {
      // Assigning FullPath first fills Directory, FileName, FileTitle and FileExt. Without
      // readMediaInfo, everything else keeps its defaults (Bitrate 4000, Fps 24).
      this.FullPath = path;
      if (!readMediaInfo)
        return;
      int iPixelFormat = 0;
      IntPtr info = WXMediaInfoLib.WXMediaInfoCreateFast(path, ref iPixelFormat);
      // A nonzero value written back into iPixelFormat stops the reading. The handle is released
      // if one was returned, and the object keeps only its path data.
      if (iPixelFormat != 0)
      {
        if (info != IntPtr.Zero)
          WXMediaInfoLib.WXMediaInfoDestroy(info);
        return;
      }
      long bitrate = WXMediaInfoLib.WXMediaInfoGetVideoBitrate(info);
      double avgFps = WXMediaInfoLib.WXMediaInfoGetVideoAvgFps(info);
      long fileSize = WXMediaInfoLib.WXMediaInfoGetFileSize(info);
      long fileDuration = WXMediaInfoLib.WXMediaInfoGetFileDuration(info);
      // The handle is released right after the four reads; the properties are then set from the
      // locals.
      WXMediaInfoLib.WXMediaInfoDestroy(info);
      this.Bitrate = bitrate;
      this.Fps = (float) avgFps;
      this.Size = fileSize;
      // Integer division truncates: 65432 becomes "65".
      this.Duration = (fileDuration / 1000L).ToString();
      // CanOperate becomes true only on this path, once the media details were read.
      this.CanOperate = true;
      // A second handle is opened just for the thumbnail. If it can't be created, FilePicName
      // stays empty and no picture is set.
      IntPtr picInfo = WXMediaInfoLib.WXMediaInfoCreateFast(this.FullPath, ref iPixelFormat);
      if (!(picInfo != IntPtr.Zero))
        return;
      // Eight hex digits of a new GUID plus its first hyphen, followed by the local time stamp, so
      // thumbnails made in the same second still get different names.
      string filePath = Guid.NewGuid().ToString().Substring(0, 9) + DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".jpg";
      string picDir = System.IO.Path.Combine(AppSettings.UserAppDataPath, "videoPic\\");
      // The thumbnail is written only when the videoPic folder exists or can be created; the
      // handle is destroyed either way.
      if (FileDirectoryHelper.CreatPath(picDir))
      {
        filePath = System.IO.Path.Combine(picDir, filePath);
        iPixelFormat = WXMediaInfoLib.WXMediaInfoGetCusPicture(picInfo, filePath, 102);
        this.FilePicName = filePath;
      }
      WXMediaInfoLib.WXMediaInfoDestroy(picInfo);
    }

    public RecordAVFile(string path, string size, string resolution)
    {
      this.FullPath = path;
      // Used for screenshots, where the third value is the image's "W*H" text, which is stored in
      // Duration.
      this.Size = BehaviorStatistics.StrToLong(size);
      this.Duration = resolution;
    }

    public RecordAVFile(string path, string size, string duration, string bitrate, string fps, string picPath, string renewPath, string recMode)
    {
      this.FullPath = path;
      this.Size = BehaviorStatistics.StrToLong(size);
      this.Duration = duration;
      this.Bitrate = BehaviorStatistics.StrToLong(bitrate);
      this.Fps = RecordAVFile.StrToFloat(fps);
      // Setting FilePicName loads the thumbnail on the UI dispatcher and blocks until it has run.
      this.FilePicName = picPath;
      this.FileRenewName = renewPath;
      int result;
      // "1" maps to Able and "0" to BestFulency; an empty or unparseable value, or any other
      // number, falls back to BestQuality.
      if (string.IsNullOrEmpty(recMode) || !int.TryParse(recMode, out result))
        this.RecPriority = enumPriority.BestQuality;
      else if (result == 1)
        this.RecPriority = enumPriority.Able;
      else if (result == 0)
        this.RecPriority = enumPriority.BestFulency;
      else
        this.RecPriority = enumPriority.BestQuality;
    }

    public bool Rename(string newFileTiltle)
    {
      // Every call waits half a second on the calling thread before doing anything, including
      // calls from the FileTitle setter.
      Thread.Sleep(500);
      // A title that cleans to empty returns false without touching the disk.
      newFileTiltle = FileNameHelper.RemoveErrorChars(newFileTiltle);
      if (string.IsNullOrEmpty(newFileTiltle))
        return false;
      // The old path is kept for the .data lookup and for restoring FullPath on failure.
      string fullPath = this.FullPath;
      try
      {
        // The extension is kept: title "meeting" with extension "mp4" gives "meeting.mp4" in the
        // same directory.
        string newFileName = string.Format("{0}.{1}", newFileTiltle, this.fileExt);
        string filepath = System.IO.Path.Combine(this.Directory, newFileName);
        // An existing target is never overwritten; GetNoDuplicateName supplies another path
        // instead.
        if (System.IO.File.Exists(filepath))
          filepath = Zenvitor.CommUtilities.Utils.GetNoDuplicateName(filepath);
        new FileInfo(this.FullPath).MoveTo(filepath);
        // Updating FullPath re-splits the name, so FileTitle and FileExt now describe the moved
        // file.
        this.FullPath = filepath;
        // The companion follows the rename only when this setting is on and the old .data file
        // exists. A failure there is logged, and the rename still counts as done.
        if (AppSettings.IsGenerateTampData)
        {
          try
          {
            string fileName = System.IO.Path.GetFileName(fullPath);
            string path = RecordAVFile.recordFileDataPath + "\\" + fileName + ".data";
            if (System.IO.File.Exists(path))
            {
              string newDataPath = RecordAVFile.recordFileDataPath + "\\" + System.IO.Path.GetFileName(filepath) + ".data";
              new FileInfo(path).MoveTo(newDataPath);
            }
          }
          catch (Exception ex)
          {
            this.log.ErrorFormat("Error in renaming temp: {0}.", ex.Message);
          }
        }
        return true;
      }
      catch (Exception ex)
      {
        this.log.ErrorFormat("Error while renaming, {0}, {1}, {2}.", this.FullPath, newFileTiltle, ex.Message);
        // A failure in the move is logged and the path captured before it is put back.
        this.FullPath = fullPath;
      }
      return false;
    }

    public bool RenameWithScreenShot(string newFileTiltle)
    {
      // Same move as Rename, but with no delay, no cleaning of the title, no .data handling and no
      // events; the caller only gets the bool.
      string fullPath = this.FullPath;
      try
      {
        string newFileName = string.Format("{0}.{1}", newFileTiltle, this.fileExt);
        string filepath = System.IO.Path.Combine(this.Directory, newFileName);
        if (System.IO.File.Exists(filepath))
          filepath = Zenvitor.CommUtilities.Utils.GetNoDuplicateName(filepath);
        new FileInfo(this.FullPath).MoveTo(filepath);
        this.FullPath = filepath;
        return true;
      }
      catch (Exception ex)
      {
        this.log.ErrorFormat("Error while renaming, {0}, {1}, {2}.", this.FullPath, newFileTiltle, ex.Message);
        this.FullPath = fullPath;
      }
      return false;
    }

    public string GetOnlySign()
    {
      return FileDirectoryHelper.GetFileOnlySign(this.FullPath);
    }

    private void SetVideoSource()
    {
      try
      {
        // Invoke runs the lambda on the UI thread and waits, so a caller on a pool thread blocks
        // until it completes. An exception is swallowed and the previous picture stays.
        Application.Current.Dispatcher.Invoke((Action) (() =>
        {
          if (string.IsNullOrEmpty(this.FilePicName))
          {
            this.FilePicSource = new BitmapImage(new Uri(string.Format("pack://application:,,,/Resources/Images/{0}.jpg", "Black")));
          }
          else
          {
            this.FilePicSource = ImageResFileHelper.GetVideoFirstImage(this.FilePicName);
          }
        }));
      }
      catch
      {
      }
    }

    private void SetAudioSource()
    {
      // There is no catch here, so a failure reaches whoever read IsAudio.
      Application.Current.Dispatcher.Invoke((Action) (() => this.FilePicSource = ImageResFileHelper.GetPngImage("audioPlayImage", false)));
    }

    public void SetScreenshotSource()
    {
      try
      {
        Application.Current.Dispatcher.Invoke((Action) (() => this.FilePicSource = ImageResFileHelper.GetScreenshotFirstImage(this.FullPath)));
      }
      catch
      {
      }
    }

    private void SetDirAndName()
    {
      // The backing fields are written directly through out parameters, so the FileTitle setter
      // and its rename never run while a path is being set.
      FileDirectoryHelper.GetFileDirAndName(this.FullPath, out this.directory, out this.fileName);
      FileDirectoryHelper.GetFileTitleAndExt(this.FileName, out this.fileTile, out this.fileExt);
      this.PropertyChanged(this, new PropertyChangedEventArgs("FileName"));
    }

    private static float StrToFloat(string str)
    {
      float result = 0.0f;
      // Null, empty or unparseable text yields 0. Parsing follows the current culture, so "24.5"
      // needs a culture that uses "." as its decimal separator.
      if (!string.IsNullOrEmpty(str) && float.TryParse(str, out result))
        return result;
      return 0.0f;
    }

    private static int StrToInt(string str)
    {
      int result = 0;
      // Same rule for integers: anything that doesn't parse yields 0.
      if (!string.IsNullOrEmpty(str) && int.TryParse(str, out result))
        return result;
      return 0;
    }
  }
}
