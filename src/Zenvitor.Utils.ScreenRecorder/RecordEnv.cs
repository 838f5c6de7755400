/*
 * RecordEnv is a static front over the recording engine types (Rec, RecVideo, RecWebcam, RecAudio)
 * and the saved RecorderConfig settings. Its list properties pass the engine's arrays through,
 * with null turned into an empty array. Its audio properties resolve the device or option in use
 * from a caller's override, the default device, or the saved config. InitRecorder must run before
 * the engine lists are relied on: it starts the engine, fills blank config entries with engine
 * defaults and works out which audio device kinds exist. UninitRecorder releases the engine so a
 * later InitRecorder starts it again.
 */
using Zenvitor.Utils.Record;
using AudioDevice = Zenvitor.Utils.Record.RecAudio.AudioDevice;
using log4net;
using System.Windows.Forms;
using System;
using System.Drawing;
using System.Text.RegularExpressions;

namespace Zenvitor.Utils.ScreenRecorder
{
    public static class RecordEnv
    {
        static ILog log = LogManager.GetLogger(typeof(RecordEnv));

        /// <summary>
        /// Set only after Rec.Init succeeds and cleared only after Rec.Release succeeds; it makes
        /// repeated InitRecorder calls return at once.
        /// </summary>
        static bool initialized = false;

        /// <summary>
        /// Null means no override, so the matching Using...Device getter falls back to the default
        /// device of that type.
        /// </summary>
        static AudioDevice customUsingSystemSoundDevice = null;
        static AudioDevice customUsingMicrophoneDevice = null;


        public static string DefaultTempDir
        {
            get { return Zenvitor.Utils.ScreenRecorder.FileDirectoryProcessor.DefaultTempDirectory; }
        }

        /// <summary>
        /// When the engine list is null, a new empty array is returned so callers can loop without
        /// a null check; the other list properties below follow the same rule.
        /// </summary>
        public static string[] PresetRegions
        {
            get
            {
                if (RecVideo.VideoPresetRegions == null)
                {
                    return new string[0];
                }
                else
                {
                    return RecVideo.VideoPresetRegions;
                }
            }
        }

        public static WebCamDevice[] WebCamDevices
        {
            get
            {
                if (RecWebcam.WebCamDevices == null)
                {
                    return new WebCamDevice[0];
                }
                else
                {
                    return RecWebcam.WebCamDevices;
                }
            }
        }

        public static string[] VideoCodecs
        {
            get
            {
                if (RecVideo.VideoCodecs == null)
                {
                    return new string[0];
                }
                else
                {
                    return RecVideo.VideoCodecs;
                }
            }
        }

        public static Int32[] Bitrates
        {
            get
            {
                if (RecVideo.Bitrates == null)
                {
                    return new Int32[0];
                }
                else
                {
                    return RecVideo.Bitrates;
                }
            }
        }

        public static Single[] FrameRates
        {
            get
            {
                if (RecVideo.FrameRates == null)
                {
                    return new Single[0];
                }
                else
                {
                    return RecVideo.FrameRates;
                }
            }
        }

        public static string[] VideoFileFormats
        {
            get
            {
                if (RecVideo.OutputFormats == null)
                {
                    return new string[0];
                }
                else
                {
                    return RecVideo.OutputFormats;
                }
            }
        }

        /// <summary>
        /// Passes RecVideo.DefaultOptions straight through, with no null handling.
        /// </summary>
        public static RecVideo.DefaultOption DefaultVedioOptions
        {
            get { return RecVideo.DefaultOptions; }
        }

        public static AudioDevice[] AudioDevices
        {
            get
            {
                if (RecAudio.AudioDevices == null)
                {
                    return new AudioDevice[0];
                }
                else
                {
                    return RecAudio.AudioDevices;
                }

            }
        }

        /// <summary>
        /// Both flags stay false until InitRecorder runs InitAudioDeviceStatus and are not
        /// recomputed later, even if the device list changes.
        /// </summary>
        public static bool HasPlaybackDevice { get; private set; }

        public static bool HasRecordingDevice { get; private set; }

        public static AudioDevice UsingSystemSoundDevice
        {
            // An override set by a caller wins; otherwise this returns the first non-null Sound
            // device marked IsDefault, or null if there is none.
            get
            {
                if (customUsingSystemSoundDevice != null)
                {
                    return customUsingSystemSoundDevice;
                }

                foreach (AudioDevice device in AudioDevices)
                {
                    if (device != null && device.Type == enumAudioDeviceType.Sound && device.IsDefault)
                    {
                        return device;
                    }
                }

                return null;
            }
            // Assigning null clears the override, and the getter goes back to looking up the
            // default device.
            set
            {
                customUsingSystemSoundDevice = value;
                log.InfoFormat("Custom set system sound device to {0}.", value != null ? value.ToString() : "null");
            }
        }

        public static bool IsUsingCustomSystemSoundDevice
        {
            get { return customUsingSystemSoundDevice != null; }
        }

        public static AudioDevice UsingMicrophoneDevice
        {
            // Resolved the same way as the system sound device, but only Microphone devices marked
            // IsDefault are matched.
            get
            {
                if (customUsingMicrophoneDevice != null)
                {
                    return customUsingMicrophoneDevice;
                }

                foreach (AudioDevice device in AudioDevices)
                {
                    if (device != null && device.Type == enumAudioDeviceType.Microphone && device.IsDefault)
                    {
                        return device;
                    }
                }

                return null;
            }
            set
            {
                customUsingMicrophoneDevice = value;
                log.InfoFormat("Custom set microphone device to {0}.", value != null ? value.ToString() : "null");
            }
        }

        public static bool IsUsingCustomMicrophoneDevice
        {
            get { return customUsingMicrophoneDevice != null; }
        }

        public static enumAudioInput UsingAudioInput
        {
            // Compares the saved config string with each enum name, case-sensitively. An empty or
            // unknown string, such as one saved for an option the enum no longer has, is
            // overwritten in RecorderConfig with the default input's name, and that default is
            // returned.
            get
            {
                enumAudioInput[] values = Enum.GetValues(typeof(enumAudioInput)) as enumAudioInput[];
                foreach (enumAudioInput input in values)
                {
                    if (input.ToString() == RecorderConfig.RecAudioInput)
                    {
                        return input;
                    }
                }

                RecorderConfig.RecAudioInput = RecAudio.DefaultOptions.Input.ToString();
                return RecAudio.DefaultOptions.Input;
            }
        }

        public static enumAudioQuality UsingAudioQuality
        {
            // Works like UsingAudioInput: an unmatched quality name in the config is replaced by
            // the default quality's name, which is then returned.
            get
            {
                enumAudioQuality[] values = Enum.GetValues(typeof(enumAudioQuality)) as enumAudioQuality[];
                foreach (enumAudioQuality quality in values)
                {
                    if (quality.ToString() == RecorderConfig.RecAudioQuality)
                    {
                        return quality;
                    }
                }

                RecorderConfig.RecAudioQuality = RecAudio.DefaultOptions.Quality.ToString();
                return RecAudio.DefaultOptions.Quality;
            }
        }

        /// <summary>
        /// InitRecConfig sets this to "MP3" on each initialization that gets past the initialized
        /// check; at any other time it holds whatever a caller last assigned.
        /// </summary>
        public static string UsingAudioFormat { get; set; }

        public static string[] AudioInputs
        {
            get
            {
                if (RecAudio.AudioInputs == null)
                {
                    return new string[0];
                }
                else
                {
                    return RecAudio.AudioInputs;
                }
            }
        }

        public static string[] AudioQualities
        {
            get
            {
                if (RecAudio.AudioQualitys == null)
                {
                    return new string[0];
                }
                else
                {
                    return RecAudio.AudioQualitys;
                }
            }
        }

        public static string[] AudioFormats
        {
            get
            {
                if (RecAudio.OutputFormats == null)
                {
                    return new string[0];
                }
                else
                {
                    return RecAudio.OutputFormats;
                }
            }
        }

        public static RecAudio.DefaultOption DefaultAudioOptions
        {
            get { return RecAudio.DefaultOptions; }
        }

        /// <summary>
        /// Returns the first non-null webcam whose Name equals deviceName exactly,
        /// case-sensitively; a null or empty name, or no match, gives null.
        /// </summary>
        public static WebCamDevice GetWebcamDeviceByName(string deviceName)
        {
            if (string.IsNullOrEmpty(deviceName))
            {
                return null;
            }

            WebCamDevice[] devices = WebCamDevices;
            foreach (WebCamDevice device in devices)
            {
                if (device != null && device.Name == deviceName)
                {
                    return device;
                }
            }

            return null;
        }

        public static void InitRecorder(bool audio, bool video, bool webcam)
        {
            // Once initialized, a later call does not refresh the config defaults or the audio
            // device flags.
            if (initialized)
            {
                return;
            }

            // A failure is only logged and leaves initialized false, so a later call tries
            // Rec.Init again.
            try
            {
                Rec.Init(audio, video, webcam);
                initialized = true;
            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to init Rec, {0}.", e.Message);
            }

            // These two steps run whether or not Rec.Init succeeded, so the device flags may be
            // computed from an empty device list.
            InitRecConfig();
            InitAudioDeviceStatus();
        }

        public static void UninitRecorder()
        {
            // If Release throws, initialized stays true and InitRecorder will keep returning
            // early.
            try
            {
                Rec.Release();
                initialized = false;
            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to release Rec, {0}.", e.Message);
            }
        }

        /// <summary>
        /// Takes the first "&lt;digits&gt;x&lt;digits&gt;" run in the text, so "1280x720 (HD)"
        /// gives Size(1280, 720). Text with no such run, such as "x720", gives Size.Empty. So does
        /// a number too large for int, such as "99999999999x10", because int.TryParse fails on it.
        /// </summary>
        public static Size GetPresetRegionSize(string sizeText)
        {
            if (string.IsNullOrEmpty(sizeText))
            {
                return Size.Empty;
            }

            Regex sizeComparer = new Regex("\\d+x\\d+", RegexOptions.Compiled);
            MatchCollection sizeMath = sizeComparer.Matches(sizeText);
            if (sizeMath.Count > 0)
            {
                // The match only ever holds digits and one 'x', so splitting on 'x' yields exactly
                // the width part and the height part.
                string[] sizeParams = sizeMath[0].Value.Split(new char[] { 'x' });
                int w, h;
                if (sizeParams.Length > 1 && int.TryParse(sizeParams[0], out w) && int.TryParse(sizeParams[1], out h))
                {
                    return new Size(w, h);
                }
            }

            return Size.Empty;
        }

        /// <summary>
        /// Only blank entries are filled: an empty string or a zero number in RecorderConfig takes
        /// the engine default. Non-empty values are kept even if they are not valid names; the
        /// UsingAudioInput and UsingAudioQuality getters correct those later.
        /// </summary>
        private static void InitRecConfig()
        {
            RecordEnv.UsingAudioFormat = "MP3";
            if (RecorderConfig.RecAudioQuality == "")
            {
                RecorderConfig.RecAudioQuality = RecAudio.DefaultOptions.Quality.ToString();
            }
            if (RecorderConfig.RecAudioInput == "")
            {
                RecorderConfig.RecAudioInput = RecAudio.DefaultOptions.Input.ToString();
            }
            if (RecorderConfig.RecVideoCodec == "")
            {
                RecorderConfig.RecVideoCodec = RecVideo.DefaultOptions.VideoCodec;
            }
            if (RecorderConfig.RecVideoBitrate == 0)
            {
                RecorderConfig.RecVideoBitrate = RecVideo.DefaultOptions.Bitrate;
            }
            if (RecorderConfig.RecVideoFrameRate == 0)
            {
                RecorderConfig.RecVideoFrameRate = RecVideo.DefaultOptions.FrameRate;
            }
        }

        /// <summary>
        /// Both flags are reset first, so the result reflects only the current device list.
        /// </summary>
        private static void InitAudioDeviceStatus()
        {
            RecordEnv.HasPlaybackDevice = false;
            RecordEnv.HasRecordingDevice = false;

            AudioDevice[] audioDevice = AudioDevices;
            foreach (AudioDevice device in audioDevice)
            {
                if (device != null)
                {
                    if (device.Type == enumAudioDeviceType.Sound)
                    {
                        RecordEnv.HasPlaybackDevice = true;
                    }
                    else if (device.Type == enumAudioDeviceType.Microphone)
                    {
                        RecordEnv.HasRecordingDevice = true;
                    }
                }

                // The check sits outside the null test, so the scan stops as soon as both a Sound
                // and a Microphone device have been seen, whatever the remaining entries are.
                if (RecordEnv.HasPlaybackDevice && RecordEnv.HasRecordingDevice)
                {
                    break;
                }
            }
        }
    }
}
