/*
 * Holds one recorded audio or video file's path together with the directory, name, title and
 * extension split out of it, plus size, duration and two URL strings. Setting FullPath, including
 * from the constructors, re-splits the path through FileDirectoryProcessor so the read-only
 * derived values stay in step with it. Rename swaps only the name part and recomputes title and
 * extension, and falls back to the previous path if any step throws.
 */
using System;
using System.IO;

namespace Zenvitor.Utils.ScreenRecorder
{
    public class RecordAVFile
    {
        /// <summary>
        /// These fields start as empty strings, so a default-constructed object reports "" rather
        /// than null for every path part.
        /// </summary>
        private string directory = "";
        private string fileName = "";
        private string fileTile = "";
        private string fileExt = "";
        private string fullPath = "";

        /// <summary>
        /// 文件大小
        /// </summary>
        public string Size { get; set; }

        /// <summary>
        /// 时长
        /// </summary>
        public string Duration { get; set; }

        /// <summary>
        /// 文件目录
        /// </summary>
        public string Directory
        {
            get { return directory; }
        }

        /// <summary>
        /// 文件名
        /// </summary>
        public string FileName
        {
            get { return fileName; }
        }

        public string FileTitle
        {
            get { return fileTile; }
        }

        public string FileExt
        {
            get { return fileExt; }
        }

        /// <summary>
        /// 文件能进行操作
        /// </summary>
        public bool CanOperate { get; set; }           

        /// <summary>
        /// 文件全路径，为了保证有效性，需要用户手动赋值
        /// </summary>
        public string FullPath
        {
            get { return fullPath; }
            set
            {
                // Assigning the same path again is ignored; since the field starts as "", the
                // constructors' "" argument never calls SetDirAndName.
                if (fullPath != value)
                {
                    fullPath = value;
                    SetDirAndName();
                }
            }
        }

        /// <summary>
        /// 文件存在且路径正确
        /// </summary>
        public bool Exists {
            // File.Exists returns false instead of throwing for a null, empty or malformed path,
            // and it checks the disk on every read.
            get { return File.Exists(FullPath); }
        }
                
        /// <summary>
        /// youtube上该视频的Url
        /// </summary>
        public String YoutubeUrl { get; set; }

        /// <summary>
        /// ftp上该视频的Url
        /// </summary>
        public String FtpUrl { get; set; }

        public RecordAVFile() : this("", "", "") { }
        public RecordAVFile(string path) : this(path, "", "") { }

        public RecordAVFile(string path, string size, string duration)
        {
            this.FullPath = path;
            this.Size = size;
            this.Duration = duration;
            this.CanOperate = false;
        }

        /// <summary>
        /// 重命名文件
        /// </summary>
        /// <param name="newFileName"></param>
        public void Rename(string newFileName)
        {
            // Changes only this object's fields and does no file operation itself; with Directory
            // "D:\rec" and newFileName "clip2.mp4" the path becomes "D:\rec\clip2.mp4" and title
            // and extension are re-split from the new name.
            String backupPath = FullPath;

            try
            {
                this.fileName = newFileName;
                this.fullPath = Path.Combine(Directory, fileName);
                FileDirectoryProcessor.GetFileTitleAndExt(FileName, out fileTile, out fileExt);
            }
            catch
            {
                // Restoring the field and reparsing the saved path restores
                // directory, name, title and extension together.
                this.fullPath = backupPath;
                SetDirAndName();
            }
        }

        /// <summary>
        /// 根据全路径足名获取文件目录和文件名
        /// </summary>
        private void SetDirAndName()
        {
            // The name must be split out of the path before title and extension can be split out
            // of that name.
            FileDirectoryProcessor.GetFileDirAndName(FullPath, out directory, out fileName);
            FileDirectoryProcessor.GetFileTitleAndExt(FileName, out fileTile, out fileExt);
        }
    }

}
