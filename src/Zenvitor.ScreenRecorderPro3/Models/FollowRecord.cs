using System.Drawing;
using Zenvitor.Utils.Record;
using Zenvitor.ScreenRecorderPro3.Recording;
using Zenvitor.ScreenRecorderPro3.Helpers;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// Settings for recording that follows a chosen program; turned into an IRecord when that
    /// program starts.
    /// </summary>
    class FollowRecord : NotifyPropertyChangedObject
    {
        private ILog log = LogManager.GetLogger(typeof(FollowRecord));

        private string processFilePath = "";
        private Rectangle region = Rectangle.Empty;
        private RecordModel.SupportedRegionMode regionMode = RecordModel.SupportedRegionMode.Fullscreen;
        private enumAudioInput audioInput = enumAudioInput.Line1;
        private string webcam = "";

        public string ProcessFilePath
        {
            get { return processFilePath; }
            set { this.Set(() => ProcessFilePath, ref processFilePath, value); }
        }

        /// <summary>
        /// Gives "" for an empty path or when the path cannot be parsed.
        /// </summary>
        private string ProcessFileName
        {
            get
            {
                if (!string.IsNullOrEmpty(ProcessFilePath))
                {
                    try
                    {
                        return System.IO.Path.GetFileNameWithoutExtension(ProcessFilePath);
                    }
                    catch
                    {
                    }
                }

                return "";
            }
        }

        public Rectangle Region
        {
            get { return region; }
            set { this.Set(() => Region, ref region, value); }
        }

        public RecordModel.SupportedRegionMode RegionMode
        {
            get { return regionMode; }
            set { this.Set(() => RegionMode, ref regionMode, value); }
        }

        /// <summary>
        /// Not raised through Set, so binding gets no change notice for this property.
        /// </summary>
        public string ChosenScreen
        {
            get;
            set;
        }

        public enumAudioInput AudioInput
        {
            get { return audioInput; }
            set { this.Set(() => AudioInput, ref audioInput, value); }
        }

        public string Webcam
        {
            get { return webcam; }
            set { this.Set(() => Webcam, ref webcam, value); }
        }

        /// <summary>
        /// Returns null when OnlySound has neither a webcam nor an audio input, and also for any
        /// other region mode.
        /// </summary>
        public IRecord CreateRecord()
        {
            IRecord record = null;

            // 全屏录制
            if (RegionMode == RecordModel.SupportedRegionMode.Fullscreen)
            {
                record = RecordFactory.CreateRecord(enumRecType.FullScreen);
                record.FileFormat = AppSettings.OutputVideoFileFormat;
                record.ScreenDevice = ChosenScreen;
                record.RecOptions.RecordRect = ScreenHelper.GetScreenBounds(ChosenScreen);
            }
            else if (RegionMode == RecordModel.SupportedRegionMode.Custom)
            {
                record = RecordFactory.CreateRecord(enumRecType.Custom);
                record.FileFormat = AppSettings.OutputVideoFileFormat;
                record.RecOptions.RecordRect = Region;
            }
            // 电脑（摄像头）录制(只有声音) 
            else if (RegionMode == RecordModel.SupportedRegionMode.OnlySound)
            {
                // In OnlySound mode a named webcam wins over audio-only recording.
                if (!string.IsNullOrEmpty(Webcam))
                {
                    record = RecordFactory.CreateRecord(enumRecType.Webcam);
                    record.RecOptions.WebcamDevice = WebcamModel.Instance.GetWebcamDeviceByName(Webcam);
                    // An ellipse preview shape adds a mask image the size of the webcam frame as a
                    // watermark at the origin.
                    if (AppSettings.PreviewWebcamShape == (int)HighLightWebcamModel.WebcameFrameTypes.typeEllipse)
                    {
                        record.RecOptions.WatermarkImage = ImageHelper.CreatCameraMaskToTempFile(record.RecOptions.WebcamDevice.SelectedProperty.FrameSize);
                        record.RecOptions.WatermarkImageBounds = new Rectangle(new Point(0, 0), record.RecOptions.WebcamDevice.SelectedProperty.FrameSize);
                    }
                    record.FileFormat = AppSettings.OutputVideoFileFormat;
                }
                else if (AudioInput != enumAudioInput.None)
                {
                    record = RecordFactory.CreateRecord(enumRecType.OnlyAudio);
                    record.RecOptions.AudioFormat = AppSettings.OutputAudioFileFormat;
                    record.FileFormat = record.RecOptions.AudioFormat;
                }
            }

            if (record != null)
            {
                record.CreateType = RecordCreateType.Follow;
                record.RecOptions.AudioInput = enumAudioInput.Both;
                record.RecOptions.StopType = enumRecStopType.AsManual;
                record.RunInBackground = true;
                record.ResotoreInterface = false;
                // Only audio recordings pass their format to GetDefaultOutputFileName; other types
                // pass "".
                record.RecOptions.OutputFile = RecordManager.GetDefaultOutputFileName("", record.RecOptions.RecordType != enumRecType.OnlyAudio ? "" : record.RecOptions.AudioFormat);

                if (AudioInput != enumAudioInput.None)
                {
                    string strAudioInput = AudioInput.ToString();
                    // A source gets its level only if a matching device exists and the input
                    // covers it; otherwise its level is 0.
                    bool systemAvailable = RecordModel.HasAudioPlaybackDevice && (strAudioInput == "System" || strAudioInput == "Both");
                    record.RecOptions.AudioSystemLevel = systemAvailable ? UIRecOptions.Instance.SystemAudioLevel : 0;
                    bool microphoneAvailable = RecordModel.HasAudioRecordingDevice && (strAudioInput == "Microphone" || strAudioInput == "Both");
                    record.RecOptions.AudioMicrophoneLevel = microphoneAvailable ? UIRecOptions.Instance.MicrophoneLevel : 0;
                }
                else
                {
                    record.RecOptions.AudioSystemLevel = 0;
                    record.RecOptions.AudioMicrophoneLevel = 0;
                }
            }
            else
            {
                log.ErrorFormat("Null record create, this must be invalid data: {0}, {1}, {2}.", RegionMode, Webcam ?? "", AudioInput);
            }

            return record;
        }

        /// <summary>
        /// Copies every setting, including ChosenScreen; a null source changes nothing.
        /// </summary>
        public void CopyData(FollowRecord frec)
        {
            if (frec != null)
            {
                ProcessFilePath = frec.ProcessFilePath;
                Region = frec.Region;
                RegionMode = frec.RegionMode;
                AudioInput = frec.AudioInput;
                Webcam = frec.Webcam;
                ChosenScreen = frec.ChosenScreen;
            }
        }
    }
}
