/*
 * Picks an SVG resource key from a bound value and a string converter parameter, and returns
 * whatever ImageResFileHelper.GetSvgImage gives for that key. Convert dispatches on the parameter
 * to one private method per mapping. Each method unboxes or casts the value and chooses a normal,
 * hover or pressed key, the menu methods also from a button state number that Convert passes in.
 * No fields are kept, so calls share no state. Any exception during conversion is swallowed and
 * the target receives null.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    /// <summary>
    /// Maps binding state to SVG icons. The parameter picks the mapping. A bad value type or an
    /// unknown parameter gives null, and ConvertBack leaves the source unchanged.
    /// </summary>
    class StatusImageConverter : IValueConverter
    {
        /// <summary>
        /// The binding engine passes the source value and the ConverterParameter. For example,
        /// parameter "MenuAudioHover" with value "Microphone" reaches ConvertMenuAudio with
        /// buttonState 2 and returns the result for "microphoneHover-1".
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                // The as cast turns a non-string parameter into null, which matches no case, so it
                // reaches the final return null just like an unlisted string.
                switch (parameter as string)
                {
                    case "WindowDisplayStatus":
                        return ConvertWindowDisplayStatus(value);
                    case "ScheduleTaskRunningStatus":
                        return ConvertScheduleTaskRunningStatus(value);
                    case "ScheduleTaskRepeat":
                        return ConvertScheduleTaskRepeat(value);
                    case "ScheduleTaskDaily":
                        return ConvertScheduleTaskDaily(value);
                    case "AutoStopStatus":
                        return ConvertAutoStopStatus(value);
                    case "AutoStopStatusHover":
                        // The second argument 2 picks the hover image for the unchecked state. The
                        // checked state always gets the same image.
                        return ConvertAutoStopStatus(value, 2);
                    case "RecordingStopStatus":
                        return ConvertRecordingStopStatus(value);
                    case "RecordingStopStatus2":
                        return ConvertRecordingStopStatus2(value);
                    case "AutoCutStatus":
                        return ConvertAutoCutStatus(value);
                    case "WaterMarkStatus":
                        return ConvertWaterMarkStatus(value);
                    case "MenuScreenNormal":
                        // The menu methods take 1 for normal, 2 for hover and 3 for pressed. The
                        // value 3 is served by each switch's default branch rather than by a case
                        // of its own.
                        return ConvertMenuScreen(value, 1);
                    case "MenuScreenHover":
                        return ConvertMenuScreen(value, 2);
                    case "MenuScreenDown":
                        return ConvertMenuScreen(value, 3);
                    case "MenuAudioNormal":
                        return ConvertMenuAudio(value, 1);
                    case "MenuAudioHover":
                        return ConvertMenuAudio(value, 2);
                    case "MenuAudioDown":
                        return ConvertMenuAudio(value, 3);
                }
            }
            catch
            {

            }
            // Besides unknown parameters, this is also reached after the empty catch. A null value
            // or a boxed value of another type makes the unboxing casts in the helpers throw, for
            // example (int)value on a boxed long or on null.
            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Binding.DoNothing makes the binding engine skip the source update, so a two-way
            // binding through this converter never writes back.
            return System.Windows.Data.Binding.DoNothing;
        }

        private object ConvertWindowDisplayStatus(object value)
        {
            // The unboxing cast needs a boxed int. Any nonzero value, such as 1 or -1, selects the
            // pressed key, and only 0 gives the normal one.
            if ((int)value != 0)
            {
                return Helpers.ImageResFileHelper.GetSvgImage("diplay-down");
            }
            return Helpers.ImageResFileHelper.GetSvgImage("diplay-normal");
        }
        private object ConvertScheduleTaskRunningStatus(object value)
        {
            // 1 shows the pressed image and 2 the hover image. Every other value shows normal.
            switch ((int)value)
            {
                case 2:
                    return Helpers.ImageResFileHelper.GetSvgImage("task-hover");
                case 1:
                    return Helpers.ImageResFileHelper.GetSvgImage("task-down");
                default:
                    return Helpers.ImageResFileHelper.GetSvgImage("task-normal");
            }
        }
        private object ConvertScheduleTaskRepeat(object value)
        {
            // A null or non-bool value throws here, and Convert then returns null. True selects
            // the hover key.
            if ((bool)value)
            {
                return Helpers.ImageResFileHelper.GetSvgImage("cycleScheduledTaskPop-hover");
            }
            return Helpers.ImageResFileHelper.GetSvgImage("cycleScheduledTaskPop-normal");
        }
        private object ConvertScheduleTaskDaily(object value)
        {
            if ((bool)value)
            {
                return Helpers.ImageResFileHelper.GetSvgImage("repeatScheduledTaskPop-hover");
            }
            return Helpers.ImageResFileHelper.GetSvgImage("repeatScheduledTaskPop-normal");
        }
        private object ConvertAutoStopStatus(object value, int buttonState = 1)
        {
            // Only exactly 1 counts as checked, and it wins over buttonState. Values 0, 2 or any
            // other int fall through: buttonState 1 gives the unchecked key and any other
            // buttonState the hover key.
            if ((int)value == 1)
            {
                return Helpers.ImageResFileHelper.GetSvgImage("Circle_Checked");
            }
            if (buttonState == 1)
            {
                return Helpers.ImageResFileHelper.GetSvgImage("Circle_UnChecked");
            }
            return Helpers.ImageResFileHelper.GetSvgImage("Circle_Hover");
        }
        private object ConvertRecordingStopStatus(object value)
        {
            // True selects the hover key that ConvertRecordingStopStatus2 also uses. The two
            // mappings differ only in the key used for false.
            if ((bool)value)
            {
                return Helpers.ImageResFileHelper.GetSvgImage("setTimeSizeHover");
            }
            return Helpers.ImageResFileHelper.GetSvgImage("setTimeSize");
        }
        private object ConvertRecordingStopStatus2(object value)
        {
            if ((bool)value)
            {
                return Helpers.ImageResFileHelper.GetSvgImage("setTimeSizeHover");
            }
            return Helpers.ImageResFileHelper.GetSvgImage("setTimeSize2");
        }
        private object ConvertAutoCutStatus(object value)
        {
            // Only exactly 1 selects the hover key. A value of 0, 2 or any other int gives the
            // normal key, and ConvertWaterMarkStatus follows the same rule.
            if ((int)value == 1)
            {
                return Helpers.ImageResFileHelper.GetSvgImage("segmentation-Hover");
            }
            return Helpers.ImageResFileHelper.GetSvgImage("segmentation-normal");
        }
        private object ConvertWaterMarkStatus(object value)
        {
            if ((int)value == 1)
            {
                return Helpers.ImageResFileHelper.GetSvgImage("wartmarkHover");
            }
            return Helpers.ImageResFileHelper.GetSvgImage("wartmark");
        }

        /// <summary>
        /// buttonState: 1 is normal, 2 is hover, and any other value is pressed. Full
        /// screen and game modes have their own icons. Every other region mode uses the region
        /// icon.
        /// </summary>
        private object ConvertMenuScreen(object value, int buttonState)
        {
            // This cast throws when the value is null or not a boxed SupportedRegionMode, for
            // example a string, and Convert turns that into null.
            Models.RecordModel.SupportedRegionMode model = (Models.RecordModel.SupportedRegionMode)value;
            // Fullscreen is tested before Game. A mode matching neither skips both blocks and
            // reaches the region switch.
            if (model == Models.RecordModel.SupportedRegionMode.Fullscreen)
            {
                switch (buttonState)
                {
                    case 2:
                        return Helpers.ImageResFileHelper.GetSvgImage("screenTopMenuHover");
                    case 1:
                        return Helpers.ImageResFileHelper.GetSvgImage("screenTopMenu");
                    default:
                        return Helpers.ImageResFileHelper.GetSvgImage("screenTopMenuDown");
                }
            }
            else if (model == Models.RecordModel.SupportedRegionMode.Game)
            {
                switch (buttonState)
                {
                    case 2:
                        return Helpers.ImageResFileHelper.GetSvgImage("listMenuGameHover");
                    case 1:
                        return Helpers.ImageResFileHelper.GetSvgImage("listMenuGame");
                    default:
                        return Helpers.ImageResFileHelper.GetSvgImage("listMenuGameDown");
                }
            }
            // Every mode other than Fullscreen and Game lands here. As in the blocks above, any
            // buttonState other than 1 or 2 takes the pressed key.
            switch (buttonState)
            {
                case 2:
                    return Helpers.ImageResFileHelper.GetSvgImage("regionTopMenuHover");
                case 1:
                    return Helpers.ImageResFileHelper.GetSvgImage("regionTopMenu");
                default:
                    return Helpers.ImageResFileHelper.GetSvgImage("regionTopMenuDown");
            }
        }

        /// <summary>
        /// Same state numbering as ConvertMenuScreen. "Both" and "Microphone" have their own icons.
        /// Any other string, or null, falls back to the loudspeaker icons.
        /// </summary>
        private object ConvertMenuAudio(object value, int buttonState)
        {
            // The as cast gives null instead of throwing, so unlike the other mappings a wrong
            // value type still yields the loudspeaker image rather than null.
            string model =(value as string);
            // String == compares ordinally and case-sensitively, so "both" or "Both " does not
            // match and falls to the loudspeaker icons.
            if (model == "Both")
            {
                switch (buttonState)
                {
                    case 2:
                        return Helpers.ImageResFileHelper.GetSvgImage("audioTopMenuHover");
                    case 1:
                        return Helpers.ImageResFileHelper.GetSvgImage("audioTopMenu");
                    default:
                        return Helpers.ImageResFileHelper.GetSvgImage("audioTopMenuDown");
                }
            }
            else if (model == "Microphone")
            {
                switch (buttonState)
                {
                    case 2:
                        return Helpers.ImageResFileHelper.GetSvgImage("microphoneHover-1");
                    case 1:
                        return Helpers.ImageResFileHelper.GetSvgImage("microphone-1");
                    default:
                        return Helpers.ImageResFileHelper.GetSvgImage("microphoneDown-1");
                }
            }
            switch (buttonState)
            {
                case 2:
                    return Helpers.ImageResFileHelper.GetSvgImage("loudspeakHover_1");
                case 1:
                    return Helpers.ImageResFileHelper.GetSvgImage("loudspeak_1");
                default:
                    return Helpers.ImageResFileHelper.GetSvgImage("loudspeakDown_1");
            }
        }
    }
}
