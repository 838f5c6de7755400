/*
 * Collects the recorded files produced by automatic splitting, along with a default name and a
 * completion flag, and caches their combined duration and size. TotalTime and TotalSize change
 * only when UpdateFileTotal runs, so call it after the list changes.
 */
using Zenvitor.ScreenRecorderPro3;
using System.Collections.Generic;

namespace Zenvitor.ScreenRecorderPro3.Models.RecordImp
{
    class AutoCutModel
    {
        private long totalTime;
        private long totalSize;
        private List<RecordAVFile> autoCutFileList;
        private string defaultName;
        private bool haveCompletedAction;
        #region Constructor

        public AutoCutModel()
        {
            AutoCutFileList = new List<RecordAVFile>();
        }

        #endregion
        public long TotalTime
        {
            get { return totalTime; }
        }
        public long TotalSize
        {
            get { return totalSize; }
        }

        public List<RecordAVFile> AutoCutFileList
        {
            get
            {
                return autoCutFileList;
            }
            set
            {
                autoCutFileList = value;
            }
        }

        public string DefaultName
        {
            get
            {
                return defaultName;
            }
            set
            {
                defaultName = value;
            }
        }

        public bool HaveCompletedAction
        {
            get
            {
                return haveCompletedAction;
            }
            set
            {
                haveCompletedAction = value;
            }
        }


        public void UpdateFileTotal()
        {
            long time = 0;
            long size = 0;
            // Recomputes both totals from scratch: each Duration string is converted with
            // BehaviorStatistics.StrToLong and summed, and so are the sizes. An empty list gives
            // zero for both, and the list must not be null.
            foreach (RecordAVFile avFile in AutoCutFileList)
            {
                time += BehaviorStatistics.StrToLong(avFile.Duration);
                size += avFile.Size;
            }
            totalTime = time;
            totalSize = size;
        }
    }
}
