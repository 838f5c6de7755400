using System.Drawing;
using Zenvitor.Utils.Record;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// The trial limits of a recording, put on its options by RecordManager.SetTrialVersionLimit:
    /// a registered account only loses a leftover trial watermark; otherwise (except in the WPS
    /// edition) the recording carries the trial logo and stops after the trial minutes.
    /// </summary>
    static class TrialLimit
    {
        /// <summary>True when the recording is cut to the trial length (IRecord.IsTrialLimited).</summary>
        public static bool Apply(Rec.Option options, bool isRegistered, bool isWps, int trialMinutes, Image trialLogo, Rectangle trialLogoBounds)
        {
            if (options == null)
            {
                return false;
            }

            if (isRegistered)
            {
                // For registered users a leftover watermark and stop duration are cleared only
                // when watermark text is set. With empty text, StopForDuration is left unchanged.
                if (options.WatermarkText != "")
                {
                    options.WatermarkText = "";
                    options.WatermarkImage = null;
                    options.StopForDuration = 0;
                }
                return false;
            }

            // Trial limits are not applied to the WPS edition here.
            if (isWps)
            {
                return false;
            }

            if (trialLogo != null)
            {
                options.WatermarkImage = trialLogo;
                options.WatermarkImageBounds = trialLogoBounds;
            }

            // The trial limit is converted from minutes to milliseconds. For example, 3 minutes
            // gives 3 * 60 * 1000 = 180000 ms. A requested stop duration longer than this, or a
            // different stop type, is replaced by it; durations equal to the limit are kept.
            long trialDuration = trialMinutes * 60 * 1000L;
            if (options.StopType != enumRecStopType.Duration || options.StopForDuration > trialDuration)
            {
                options.StopType = enumRecStopType.Duration;
                options.StopForDuration = trialDuration;
                return true;
            }
            return false;
        }
    }
}
