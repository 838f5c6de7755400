/*
 * Static entry points for the list of recorded files: loading and saving it through RecordIO's XML
 * methods, sending files to the recycle bin, and opening one through FileManager.OpenLocalUrl.
 * Each operation catches exceptions from its work and only logs them through log4net, so callers
 * learn of failures only from the log.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Zenvitor.Utils.ScreenRecorder
{
    public static class VidoeFileMgr
    {
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(VidoeFileMgr));

        /// <summary>
        /// 读取视频文件列表
        /// </summary>
        /// <returns></returns>
        public static List<RecordAVFile> LoadFileInfo()
        {
            List<RecordAVFile> fileList = new List<RecordAVFile>();
            try
            {
                bool fileInfoUpdated;
                // fileList is filled in place through ref; when the reader reports that entries
                // changed, the corrected list is written straight back so the stored XML matches
                // what is returned.
                RecordIO.ReadFileListFormXml(ref fileList, out fileInfoUpdated);
                if (fileInfoUpdated) // 文件列表有变化，需要更新到原来的文件中
                    SaveFileInfo(fileList);
            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to read video file from file, {0}.", e.Message);
                // On any read failure the partly filled list is emptied, so callers get an empty
                // list rather than a partial one.
                fileList.Clear();
            }

            return fileList;
        }

        /// <summary>
        /// 保存录制文件到文件
        /// </summary>
        public static void SaveFileInfo(List<RecordAVFile> fileList)
        {
            try
            {
                RecordIO.SaveFileListToXml(fileList);

            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to save file list, {0}.", e.Message);
            }
        }

        /// <summary>
        /// 删除视频文件
        /// </summary>
        /// <param name="filePaths"></param>
        public static void DeleteFiles(List<String> filePaths)
        {
            if (filePaths == null || filePaths.Count == 0)
            {
                return;
            }

            // 删除文件到回收站
            foreach (string filePath in filePaths)
            {
                // Paths that no longer exist are skipped without a log entry, and one failed
                // deletion does not stop the rest of the loop.
                if (File.Exists(filePath))
                    try
                    {
                        FileManager.RemoveFileToRecycleBin(filePath);
                    }
                    catch (Exception e)
                    {
                        log.ErrorFormat("Failed to delete file, {0}, {1}.", filePath, e.Message);
                    }
            }
        }

        /// <summary>
        /// 打开指定视频文件进行播放
        /// </summary>
        /// <param name="file"></param>
        public static void PlayFile(RecordAVFile file)
        {
            if (file == null)
                return;

            try
            {
                FileManager.OpenLocalUrl(file.FullPath);
            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to play file, {0}, {1}.", file.FullPath, e.Message);
            }
        }
    }
}
