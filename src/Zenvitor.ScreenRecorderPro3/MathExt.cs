using System;

namespace Zenvitor.ScreenRecorderPro3
{
    static class MathExt
    {
        /// <summary>Degrees to radians, e.g. 180 gives Math.PI.</summary>
        public static double ToRad(this double degrees)
        {
            return degrees * Math.PI / 180;
        }
    }
}
