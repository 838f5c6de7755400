// Stand-in for the commercial Audio Sound Recorder component, the WinForms control that
// 013 Zenvitor.RecordAudio and 001 Zenvitor.AudioEditor host on their hidden PrivateWindow.
// The sound devices are not rebuilt: the machine is taken to have one capture device
// ("Microphone") and one playback device ("Speakers", recorded through its loopback), and every
// device hears SourceFile (a 16-bit PCM WAV file) or, when none is set, silence, in real time.
// Recording really takes place: the sound is measured (silence detection, spectrum) and written
// to the output file as it is heard, encoded to the format asked for by the ffmpeg program (WAV
// is written directly).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace AudioSoundRecorder
{
    public class AudioSoundRecorder : Control
    {
        private static readonly string[] CaptureNames = { "Microphone" };
        private static readonly string[] PlaybackNames = { "Speakers" };

        /// <summary>The sound every device hears: a 16-bit PCM WAV file, or silence when null.</summary>
        public static string SourceFile { get; set; }

        private readonly object sync = new object();
        private System.Threading.Timer timer;
        private Stopwatch clock;
        private BinaryReader source;
        private Stream pcm;
        private Process encoder;
        private string outputFile;
        private int rate = 44100, channels = 2;
        private long consumed, written, silentMs;
        private bool initialized, silent;
        private volatile enumRecorderStates state = enumRecorderStates.RECSTATE_STOPPED;
        private enumSoundActivationSystemModes activationMode = enumSoundActivationSystemModes.ACTIVATIONSYSTEM_SDS;
        private int silenceMinLength;
        private short[] lastBlock = new short[0];

        public AudioSoundRecorder()
        {
            WASAPI = new WasapiDevices(this);
            CoreAudioDevices = new CoreAudio();
            DisplaySpectrum = new Spectrum(this);
            DisplayVUMeter = new VUMeter();
            RecordedSound = new Sound();
            GraphicBarsManager = new GraphicBars();
            EncodeFormats = new Formats();
        }

        public event EventHandler<RecordingDurationEventArgs> RecordingDuration;
        public event EventHandler<RecordingSizeEventArgs> RecordingSize;
        public event EventHandler RecordingSilentData;
        public event EventHandler RecordingAudibleData;
        public event EventHandler RecordingPaused;
        public event EventHandler RecordingResumed;
        public event EventHandler<RecordingFinalizationDoneEventArgs> RecordingFinalizationDone;
        public event EventHandler SpectrumValueChange;
        public event EventHandler<CoreAudioDeviceStateChangeEventArgs> CoreAudioDeviceStateChange;
        public event EventHandler<CoreAudioDeviceDefaultChangeEventArgs> CoreAudioDeviceDefaultChange;

        public WasapiDevices WASAPI { get; }
        public CoreAudio CoreAudioDevices { get; }
        public Spectrum DisplaySpectrum { get; }
        public VUMeter DisplayVUMeter { get; }
        public Sound RecordedSound { get; }
        public GraphicBars GraphicBarsManager { get; }
        public Formats EncodeFormats { get; }

        public enumEncodingFormats EncodeFormatForRecording { get => EncodeFormats.ForRecording; set => EncodeFormats.ForRecording = value; }
        public enumEncodingFormats EncodeFormatForCdRipping { get; set; }
        public enumEncodingFormats EncodeFormatForExporting { get; set; }
        public enumMp3EncodeModes EncodeMp3Mode { get => EncodeFormats.MP3.EncodeMode; set => EncodeFormats.MP3.EncodeMode = value; }
        public enumMp3EncodePresets EncodeMp3Presets { get => EncodeFormats.MP3.Preset; set => EncodeFormats.MP3.Preset = value; }
        public int EncodeMp3CBR { get => EncodeFormats.MP3.CBR; set => EncodeFormats.MP3.CBR = value; }
        public int EncodeMp3ABR { get; set; }
        public bool EncodeMp3Downmix { get; set; }
        public string EncodeMp3CustomString { get; set; }
        public enumOggEncodeModes EncodeOggMode { get => EncodeFormats.OGG.EncodeMode; set => EncodeFormats.OGG.EncodeMode = value; }
        public float EncodeOggQuality { get => EncodeFormats.OGG.Quality; set => EncodeFormats.OGG.Quality = value; }
        public int EncodeOggBitrate { get => EncodeFormats.OGG.Bitrate; set => EncodeFormats.OGG.Bitrate = value; }
        public bool EncodeOggDownmix { get; set; }
        public int EncodeOggResampleFreq { get; set; }
        public string EncodeOggCustomString { get; set; }
        public enumWmaEncodeModes EncodeWmaMode { get => EncodeFormats.WMA.EncodeMode; set => EncodeFormats.WMA.EncodeMode = value; }
        public int EncodeWmaCBR { get; set; }
        public int EncodeWmaVBRQuality { get; set; }
        public enumAacEncodeModes EncodeAacMode { get => EncodeFormats.AAC.EncodeMode; set => EncodeFormats.AAC.EncodeMode = value; }
        public float EncodeAacQuality { get => EncodeFormats.AAC.Quality; set => EncodeFormats.AAC.Quality = value; }
        public bool EncodeAacWrapInMP4 { get; set; }
        public string EncodeAacCustomString { get; set; }
        /// <summary>Peak level (0-32767) below which a block counts as silence.</summary>
        public short SilenceThreshold { get; set; }

        public enumErrorCodes InitDriversType(enumDriverTypes type) => enumErrorCodes.OK;

        public enumErrorCodes InitRecordingSystem()
        {
            initialized = true;
            return enumErrorCodes.OK;
        }

        public void UseThreadsInSyncMode(bool sync) { }

        public enumErrorCodes SetRecordingMode(enumRecordingModes mode) => enumErrorCodes.OK;

        public enumErrorCodes SoundActivationSystemSet(enumSoundActivationSystemModes mode, int threshold, int minSilenceMs, string logFile)
        {
            activationMode = mode;
            SilenceThreshold = (short)Math.Max(0, Math.Min(short.MaxValue, threshold));
            silenceMinLength = minSilenceMs;
            return enumErrorCodes.OK;
        }

        public enumRecorderStates Status() => state;

        public short GetInputDevicesCount() => (short)CaptureNames.Length;
        public string GetInputDeviceDesc(short device) => CaptureNames[device];
        public short GetInputDeviceChannelDefault(short device) => 0;
        public short GetInputDeviceChannelsCount(short device) => 1;
        public string GetInputDeviceChannelDesc(short device, short channel) => CaptureNames[device];
        public enumInputChannelTypes GetInputDeviceChannelType(short device, short channel) => enumInputChannelTypes.Microphone;
        public short GetInputDeviceChannelVolume(short device, short channel) => (short)WASAPI.Volume(device, enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE);

        public enumErrorCodes SetInputDeviceChannelVolume(short device, short channel, short volume)
            => WASAPI.DeviceVolumeSet(device, enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE, enumVolumeScales.VolumeScalarScaler, volume);

        public enumErrorCodes StartFromWasapiLoopbackDevice(int device, string file)
            => device >= 0 && device < PlaybackNames.Length ? Start(file) : enumErrorCodes.ERR_INVALID_DEVICE_INDEX;

        public enumErrorCodes StartFromWasapiCaptureDevice(int device, string file)
            => device >= 0 && device < CaptureNames.Length ? Start(file) : enumErrorCodes.ERR_INVALID_DEVICE_INDEX;

        public enumErrorCodes StartFromWasapiMixer(string file)
            => WASAPI.Mixer.Count > 0 ? Start(file) : enumErrorCodes.ERR_INVALID_DEVICE_INDEX;

        public enumErrorCodes StartFromDirectSoundDevice(short device, short channel, string file)
            => device >= 0 && device < CaptureNames.Length ? Start(file) : enumErrorCodes.ERR_INVALID_DEVICE_INDEX;

        private enumErrorCodes Start(string file)
        {
            lock (sync)
            {
                if (!initialized)
                    return enumErrorCodes.ERR_NOT_INITIALIZED;
                if (state != enumRecorderStates.RECSTATE_STOPPED)
                    return enumErrorCodes.ERR_ALREADY_RECORDING;
                rate = 44100;
                channels = 2;
                source = null;
                if (!string.IsNullOrEmpty(SourceFile) && !OpenSource(SourceFile))
                    return enumErrorCodes.ERR_CANNOT_OPEN_SOURCE;
                outputFile = file;
                try
                {
                    File.WriteAllBytes(file, new byte[0]);
                    OpenOutput();
                }
                catch (Exception)
                {
                    source?.Dispose();
                    return enumErrorCodes.ERR_CANNOT_CREATE_FILE;
                }
                consumed = written = silentMs = 0;
                silent = false;
                WASAPI.Mixer.Clear();
                state = enumRecorderStates.RECSTATE_RECORDING;
                clock = Stopwatch.StartNew();
                timer = new System.Threading.Timer(_ => Capture(), null, 50, 50);
                return enumErrorCodes.OK;
            }
        }

        /// <summary>Reads the RIFF header up to the data chunk; only 16-bit PCM is taken.</summary>
        private bool OpenSource(string file)
        {
            try
            {
                var reader = new BinaryReader(File.OpenRead(file));
                if (new string(reader.ReadChars(4)) != "RIFF" || reader.ReadInt32() < 0 || new string(reader.ReadChars(4)) != "WAVE")
                    throw new InvalidDataException();
                while (true)
                {
                    var id = new string(reader.ReadChars(4));
                    var size = reader.ReadInt32();
                    if (id == "fmt ")
                    {
                        var format = reader.ReadInt16();
                        channels = reader.ReadInt16();
                        rate = reader.ReadInt32();
                        reader.ReadBytes(6);
                        if (format != 1 || reader.ReadInt16() != 16)
                            throw new InvalidDataException();
                        reader.ReadBytes(size - 16);
                    }
                    else if (id == "data")
                        break;
                    else
                        reader.ReadBytes(size);
                }
                source = reader;
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>Takes what the device heard since the last call, in real time.</summary>
        private void Capture()
        {
            if (!Monitor.TryEnter(sync))
                return;
            try
            {
                if (state != enumRecorderStates.RECSTATE_RECORDING)
                    return;
                var frames = (long)(clock.Elapsed.TotalSeconds * rate) - consumed;
                if (frames <= 0)
                    return;
                consumed += frames;
                var block = new short[frames * channels];
                for (var i = 0; i < block.Length && source != null && source.BaseStream.Position + 1 < source.BaseStream.Length; i++)
                    block[i] = source.ReadInt16();
                lastBlock = block;
                var blockMs = frames * 1000 / rate;
                if (block.Length == 0 || block.Max(s => Math.Abs((int)s)) < SilenceThreshold)
                {
                    silentMs += blockMs;
                    if (!silent && silentMs >= silenceMinLength)
                    {
                        silent = true;
                        RecordingSilentData?.Invoke(this, EventArgs.Empty);
                    }
                }
                else
                {
                    silentMs = 0;
                    if (silent)
                    {
                        silent = false;
                        RecordingAudibleData?.Invoke(this, EventArgs.Empty);
                    }
                }
                if (!(silent && activationMode == enumSoundActivationSystemModes.ACTIVATIONSYSTEM_VAD) && pcm != null)
                {
                    var bytes = new byte[block.Length * 2];
                    Buffer.BlockCopy(block, 0, bytes, 0, bytes.Length);
                    try
                    {
                        pcm.Write(bytes, 0, bytes.Length);
                        pcm.Flush();
                        written += bytes.Length;
                    }
                    catch (IOException)
                    {
                        pcm = null; // the encoder has ended: Stop reports it
                    }
                }
                SpectrumValueChange?.Invoke(this, EventArgs.Empty);
                RecordingSize?.Invoke(this, new RecordingSizeEventArgs { nDataSize = (int)written });
                RecordingDuration?.Invoke(this, new RecordingDurationEventArgs { nDuration = WrittenMs });
            }
            finally
            {
                Monitor.Exit(sync);
            }
        }

        private int WrittenMs => (int)(written * 1000 / (rate * channels * 2));

        public enumErrorCodes Pause()
        {
            if (state != enumRecorderStates.RECSTATE_RECORDING)
                return enumErrorCodes.ERR_NOT_RECORDING;
            lock (sync)
            {
                clock.Stop();
                state = enumRecorderStates.RECSTATE_PAUSED;
            }
            RecordingPaused?.Invoke(this, EventArgs.Empty);
            return enumErrorCodes.OK;
        }

        public enumErrorCodes Resume()
        {
            if (state != enumRecorderStates.RECSTATE_PAUSED)
                return enumErrorCodes.ERR_NOT_RECORDING;
            lock (sync)
            {
                clock.Start();
                state = enumRecorderStates.RECSTATE_RECORDING;
            }
            RecordingResumed?.Invoke(this, EventArgs.Empty);
            return enumErrorCodes.OK;
        }

        /// <summary>Ends the recording, writes the output file and then raises RecordingFinalizationDone.</summary>
        public enumErrorCodes Stop()
        {
            var result = enumErrorCodes.OK;
            lock (sync)
            {
                if (state == enumRecorderStates.RECSTATE_STOPPED)
                    return enumErrorCodes.ERR_NOT_RECORDING;
                state = enumRecorderStates.RECSTATE_STOPPED;
                timer.Dispose();
                source?.Dispose();
                RecordedSound.Duration = WrittenMs;
                try
                {
                    if (!CloseOutput())
                        result = enumErrorCodes.ERR_ENCODER_FAILED;
                }
                catch (Exception)
                {
                    result = enumErrorCodes.ERR_CANNOT_CREATE_FILE;
                }
            }
            RecordingFinalizationDone?.Invoke(this, new RecordingFinalizationDoneEventArgs());
            return result;
        }

        /// <summary>The output that the sound heard is written to: the WAV file, or the encoder's input.</summary>
        private void OpenOutput()
        {
            encoder = null;
            if (EncodeFormats.ForRecording == enumEncodingFormats.ENC_WAV)
            {
                pcm = File.Create(outputFile);
                WriteWaveHeader();
                return;
            }
            var info = new ProcessStartInfo("ffmpeg", string.Format("-y -hide_banner -loglevel error -f s16le -ar {0} -ac {1} -i - {2} -flush_packets 1 \"{3}\"", rate, channels, EncoderArguments(), outputFile))
            {
                UseShellExecute = false,
                CreateNoWindow = true,
                RedirectStandardInput = true,
            };
            encoder = Process.Start(info);
            pcm = encoder.StandardInput.BaseStream;
        }

        /// <summary>Finishes the output file; false when the encoder failed.</summary>
        private bool CloseOutput()
        {
            if (encoder == null)
            {
                pcm.Position = 0;
                WriteWaveHeader();
                pcm.Dispose();
                return true;
            }
            try
            {
                encoder.StandardInput.Close();
            }
            catch (IOException)
            {
            }
            encoder.WaitForExit();
            return encoder.ExitCode == 0;
        }

        /// <summary>The header of the WAV output, for the data written so far.</summary>
        private void WriteWaveHeader()
        {
            var output = new BinaryWriter(pcm);
            output.Write("RIFF".ToCharArray());
            output.Write((int)(36 + written));
            output.Write("WAVEfmt ".ToCharArray());
            output.Write(16);
            output.Write((short)1);
            output.Write((short)channels);
            output.Write(rate);
            output.Write(rate * channels * 2);
            output.Write((short)(channels * 2));
            output.Write((short)16);
            output.Write("data".ToCharArray());
            output.Write((int)written);
            output.Flush();
        }

        /// <summary>The ffmpeg encoder settings that match the chosen format and mode.</summary>
        private string EncoderArguments()
        {
            var f = EncodeFormats;
            switch (f.ForRecording)
            {
                case enumEncodingFormats.ENC_MP3:
                    var kbps = f.MP3.EncodeMode == enumMp3EncodeModes.MP3ENCODEMODE_CBR ? f.MP3.CBR / 1000
                        : f.MP3.Preset == enumMp3EncodePresets.MP3ENCODEPRESET_DEFAULT_64K ? 64
                        : f.MP3.Preset == enumMp3EncodePresets.MP3ENCODEPRESET_DEFAULT_320K ? 320 : 128;
                    return "-c:a libmp3lame -b:a " + kbps + "k -f mp3";
                case enumEncodingFormats.ENC_OGG:
                    return "-c:a libvorbis " + (f.OGG.EncodeMode == enumOggEncodeModes.OGGENCODEMODE_ABR
                        ? "-b:a " + f.OGG.Bitrate / 1000 + "k" : "-q:a " + (f.OGG.Quality / 10).ToString(System.Globalization.CultureInfo.InvariantCulture)) + " -f ogg";
                case enumEncodingFormats.ENC_WMA:
                    return "-c:a wmav2 -b:a " + (EncodeWmaCBR > 0 ? EncodeWmaCBR / 1000 : 128) + "k -f asf";
                case enumEncodingFormats.ENC_AAC:
                    return "-c:a aac -b:a " + (int)(Math.Max(f.AAC.Quality, 10) * 3.2) + "k -f adts";
                default:
                    return "-c:a flac -compression_level " + (int)f.FLAC.EncodeMode + " -f flac";
            }
        }

        /// <summary>Band levels (0-100) of the sound last heard: the peak of each equal slice.</summary>
        private void Levels(short[] table, int count)
        {
            var block = lastBlock;
            for (var i = 0; i < count && i < table.Length; i++)
            {
                var from = block.Length * i / count;
                var to = block.Length * (i + 1) / count;
                var peak = 0;
                for (var j = from; j < to; j++)
                    peak = Math.Max(peak, Math.Abs((int)block[j]));
                table[i] = (short)(peak * 100 / 32768);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && state != enumRecorderStates.RECSTATE_STOPPED)
                Stop();
            base.Dispose(disposing);
        }

        public class WasapiDevices
        {
            private readonly AudioSoundRecorder owner;
            private readonly Dictionary<string, int> latency = new Dictionary<string, int>();
            private readonly Dictionary<string, float> volume = new Dictionary<string, float>();
            private readonly HashSet<string> muted = new HashSet<string>();
            internal readonly List<string> Mixer = new List<string>();

            internal WasapiDevices(AudioSoundRecorder owner) => this.owner = owner;

            private static string[] Names(enumWasapiDeviceTypes type) => type == enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE ? CaptureNames : PlaybackNames;
            private static bool Valid(int index, enumWasapiDeviceTypes type) => index >= 0 && index < Names(type).Length;
            private static string Key(int index, enumWasapiDeviceTypes type) => type + ":" + index;
            internal float Volume(int index, enumWasapiDeviceTypes type) => volume.TryGetValue(Key(index, type), out var v) ? v : 100;

            public enumErrorCodes DeviceGetCount(enumWasapiDeviceTypes type, ref int count)
            {
                count = Names(type).Length;
                return enumErrorCodes.OK;
            }

            public string DeviceGetDesc(int index, enumWasapiDeviceTypes type) => Valid(index, type) ? Names(type)[index] : "";

            public enumErrorCodes DeviceCoreAudioIndexGet(int index, enumWasapiDeviceTypes type, ref int coreAudioIndex)
            {
                if (!Valid(index, type))
                    return enumErrorCodes.ERR_INVALID_DEVICE_INDEX;
                coreAudioIndex = index;
                return enumErrorCodes.OK;
            }

            public bool DeviceIsStarted(int index, enumWasapiDeviceTypes type) => latency.ContainsKey(Key(index, type));

            public enumErrorCodes DeviceStartShared(int index, enumWasapiDeviceTypes type, enumWasapiChannelModes mode, int latencyMs, int reserved)
            {
                if (!Valid(index, type))
                    return enumErrorCodes.ERR_INVALID_DEVICE_INDEX;
                latency[Key(index, type)] = Math.Max(latencyMs, 1);
                return enumErrorCodes.OK;
            }

            public enumErrorCodes DeviceStop(int index, enumWasapiDeviceTypes type, bool wait)
                => latency.Remove(Key(index, type)) ? enumErrorCodes.OK : enumErrorCodes.ERR_INVALID_DEVICE_INDEX;

            public enumErrorCodes DeviceLatencyGet(int index, enumWasapiDeviceTypes type, ref int latencyMs)
            {
                if (!latency.TryGetValue(Key(index, type), out var value))
                    return enumErrorCodes.ERR_INVALID_DEVICE_INDEX;
                latencyMs = value;
                return enumErrorCodes.OK;
            }

            public enumErrorCodes DeviceMuteGet(int index, enumWasapiDeviceTypes type, ref bool mute)
            {
                mute = muted.Contains(Key(index, type));
                return Valid(index, type) ? enumErrorCodes.OK : enumErrorCodes.ERR_INVALID_DEVICE_INDEX;
            }

            public enumErrorCodes DeviceMuteSet(int index, enumWasapiDeviceTypes type, bool mute)
            {
                if (!Valid(index, type))
                    return enumErrorCodes.ERR_INVALID_DEVICE_INDEX;
                if (mute) muted.Add(Key(index, type)); else muted.Remove(Key(index, type));
                return enumErrorCodes.OK;
            }

            public enumErrorCodes DeviceVolumeGet(int index, enumWasapiDeviceTypes type, enumVolumeScales scale, ref float value)
            {
                value = Volume(index, type);
                return Valid(index, type) ? enumErrorCodes.OK : enumErrorCodes.ERR_INVALID_DEVICE_INDEX;
            }

            public enumErrorCodes DeviceVolumeSet(int index, enumWasapiDeviceTypes type, enumVolumeScales scale, float value)
            {
                if (!Valid(index, type))
                    return enumErrorCodes.ERR_INVALID_DEVICE_INDEX;
                volume[Key(index, type)] = Math.Max(0, Math.Min(100, value));
                return enumErrorCodes.OK;
            }

            public enumErrorCodes MixerInputDeviceAttach(int index, enumWasapiDeviceTypes type)
            {
                if (!Valid(index, type) || owner.state != enumRecorderStates.RECSTATE_STOPPED)
                    return enumErrorCodes.ERR_INVALID_DEVICE_INDEX;
                Mixer.Add(Key(index, type));
                return enumErrorCodes.OK;
            }
        }

        /// <summary>The first device of each flow is the default one.</summary>
        public class CoreAudio
        {
            public enumErrorCodes DefaultGet(enumCoreAudioDataFlows flow, enumCoreAudioRoles role, ref int index)
            {
                index = 0;
                return enumErrorCodes.OK;
            }
        }

        /// <summary>The spectrum display; its drawing (a renderer) is not rebuilt, its table is.</summary>
        public class Spectrum
        {
            private readonly AudioSoundRecorder owner;
            internal Spectrum(AudioSoundRecorder owner) => this.owner = owner;
            public bool UseLogarithmic { get; set; }
            public short BandsWidth { get; set; }
            public Color ColorBands { get; set; }
            public Color ColorPeaks { get; set; }
            public Color ColorBackground { get; set; }
            public short ZoomPerc { get; set; }
            public short NumberOfBands { get; private set; } = 16;
            public bool Visible { get; private set; }
            public enumErrorCodes CreateNew(IntPtr hWnd, int left, int top, int width, int height) => enumErrorCodes.OK;
            public enumErrorCodes SetNumberOfBands(short count) { NumberOfBands = count; return enumErrorCodes.OK; }
            public enumErrorCodes SetBackPictureFromHandle(IntPtr hBitmap) => enumErrorCodes.OK;
            public enumErrorCodes Show(bool show) { Visible = show; return enumErrorCodes.OK; }
            public enumErrorCodes GetTable(short[] table, int count) { owner.Levels(table, count); return enumErrorCodes.OK; }
        }

        public class VUMeter
        {
            public enumVuBandsMode BandType { get; set; }
            public Color ColorBands { get; set; }
            public Color ColorPeaks { get; set; }
            public Color ColorBackground { get; set; }
            public bool Visible { get; private set; }
            public enumErrorCodes CreateNew(IntPtr hWnd, int left, int top, int width, int height) => enumErrorCodes.OK;
            public enumErrorCodes Show(bool show) { Visible = show; return enumErrorCodes.OK; }
        }

        /// <summary>The last recording.</summary>
        public class Sound
        {
            internal int Duration;
            public int GetDuration() => Duration;
            public enumErrorCodes FreeMemory() { Duration = 0; return enumErrorCodes.OK; }
        }

        public class GraphicBars
        {
            private readonly Dictionary<IntPtr, GRAPHIC_BAR_SETTINGS> bars = new Dictionary<IntPtr, GRAPHIC_BAR_SETTINGS>();

            public IntPtr Create(IntPtr hWndParent, int left, int top, int width, int height)
            {
                var handle = new IntPtr(bars.Count + 1);
                bars[handle] = new GRAPHIC_BAR_SETTINGS { bAutomaticDrop = true };
                return handle;
            }

            public enumErrorCodes SetRange(IntPtr handle, int min, int max) => bars.ContainsKey(handle) ? enumErrorCodes.OK : enumErrorCodes.ERR_INVALID_DEVICE_INDEX;

            public enumErrorCodes GetGraphicalSettings(IntPtr handle, ref GRAPHIC_BAR_SETTINGS settings)
            {
                if (!bars.TryGetValue(handle, out var value))
                    return enumErrorCodes.ERR_INVALID_DEVICE_INDEX;
                settings = value;
                return enumErrorCodes.OK;
            }

            public enumErrorCodes SetGraphicalSettings(IntPtr handle, GRAPHIC_BAR_SETTINGS settings)
            {
                if (!bars.ContainsKey(handle))
                    return enumErrorCodes.ERR_INVALID_DEVICE_INDEX;
                bars[handle] = settings;
                return enumErrorCodes.OK;
            }
        }

        public class Formats
        {
            public enumEncodingFormats ForRecording { get; set; } = enumEncodingFormats.ENC_MP3;
            public Mp3Settings MP3 { get; } = new Mp3Settings();
            public OggSettings OGG { get; } = new OggSettings();
            public WmaSettings WMA { get; } = new WmaSettings();
            public AacSettings AAC { get; } = new AacSettings();
            public FlacSettings FLAC { get; } = new FlacSettings();
        }

        public class Mp3Settings
        {
            public enumMp3EncodeModes EncodeMode { get; set; }
            public enumMp3EncodePresets Preset { get; set; } = enumMp3EncodePresets.MP3ENCODEPRESET_DEFAULT_128K;
            /// <summary>Bits per second.</summary>
            public int CBR { get; set; } = 128000;
        }

        public class OggSettings
        {
            public enumOggEncodeModes EncodeMode { get; set; }
            /// <summary>0-100.</summary>
            public float Quality { get; set; } = 70;
            public int Bitrate { get; set; } = 128000;
        }

        public class WmaSettings
        {
            public enumWmaEncodeModes EncodeMode { get; set; }
        }

        public class AacSettings
        {
            public enumAacEncodeModes EncodeMode { get; set; }
            /// <summary>0-100.</summary>
            public float Quality { get; set; } = 70;
        }

        public class FlacSettings
        {
            public enumFLACEncodeModes EncodeMode { get; set; } = enumFLACEncodeModes.ENCODE_MODE_COMPRESLEVEL_5;
        }
    }
}
