/*
 * Holds a clip's time range as start, duration and stop values, where duration and stop are two
 * ways to give the end, and a duration that is missing is worked out from stop minus start when it
 * is read.
 */
using System;

namespace Zenvitor.Media.Editing
{
    [Serializable]
    public struct ClipTime
    {
        long _start_time;
        long _clip_duration;
        long _stop_time;
        public long Start_time
        {
            get { return _start_time; }
            // Negative values are ignored and the previous start is kept.
            set { if (value >= 0) _start_time = value; }
        }
        public long Clip_duration
        {
            get
            {
                // A duration is worked out and stored only when none was set; e.g. start 100 and
                // stop 250 give 150, which is written back to the field.
                if (_clip_duration == 0 && _stop_time > _start_time)
                    _clip_duration = _stop_time - _start_time;
                return _clip_duration;
            }
            set
            {
                // A non-negative duration clears the stop value, so later reads use this duration
                // and not stop minus start.
                if (value >= 0)
                {
                    _clip_duration = value;
                    _stop_time = 0;//与stop互斥
                }
            }
        }
        public long Stop_time
        {
            get { return _stop_time; }
            set { if (value >= 0) _stop_time = value; }
        }
        public Boolean IsEmpty()
        {
            // The range is empty only when all three fields are zero, so a range with just a stop
            // value is not empty.
            if (_start_time == 0 && _clip_duration == 0 && _stop_time == 0)
                return true;
            return false;
        }

        public void Clear()
        {
            _stop_time = 0;
            _start_time = 0;
            _clip_duration = 0;
        }
    }
}
