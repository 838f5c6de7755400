/*
 * Passes a record to event handlers and lets them set Cancel, the only property they can change.
 */
using Zenvitor.ScreenRecorderPro3.Recording;
using System;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    class RecPreEventArgs : EventArgs
    {
        public IRecord CurRecord { get; private set; }
        public bool Cancel { get; set; }

        public RecPreEventArgs(IRecord curRecord)
        {
            CurRecord = curRecord;
        }
    }
}
