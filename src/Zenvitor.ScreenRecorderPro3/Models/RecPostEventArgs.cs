/*
 * Packs a record, an optional output file and two flags, all set once at construction, into event
 * data that handlers can only read.
 */
using Zenvitor.ScreenRecorderPro3.Recording;
using System;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    class RecPostEventArgs : EventArgs
    {
        public IRecord CurRecord { get; private set; }
        public bool Errored { get; private set; }
        public bool IsAutoCut { get; private set; }
        public RecordAVFile File { get; private set; }
        /// <summary>
        /// Only the record is required; file defaults to null and both flags to false.
        /// </summary>
        public RecPostEventArgs(IRecord curRecord, RecordAVFile file = null, bool errored = false, bool isAutoCut = false)
        {
            CurRecord = curRecord;
            Errored = errored;
            IsAutoCut = isAutoCut;
            File = file;
        }
    }

}
