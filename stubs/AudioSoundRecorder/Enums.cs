// Stand-in for the commercial Audio Sound Recorder component: its enumerations and event data,
// as 013 Zenvitor.RecordAudio and 001 Zenvitor.AudioEditor use them. The callers mix two naming
// generations of the component (the designer's and the code's); both spellings are kept, the older
// one as an alias of the newer value.
using System;
using System.Drawing;

namespace AudioSoundRecorder
{
    public enum enumErrorCodes
    {
        OK = 0,
        RECAPI_NOERROR = 0,
        WASAPI_NOT_SUPPORTED_ENV = -1,
        ERR_NOT_INITIALIZED = -2,
        ERR_INVALID_DEVICE_INDEX = -3,
        ERR_ALREADY_RECORDING = -4,
        ERR_NOT_RECORDING = -5,
        ERR_CANNOT_OPEN_SOURCE = -6,
        ERR_CANNOT_CREATE_FILE = -7,
        ERR_ENCODER_FAILED = -8,
    }

    public enum enumDriverTypes { DirectSound, WASAPI }
    public enum enumRecordingModes { CAPTURE }
    public enum enumRecorderStates { RECSTATE_STOPPED, RECSTATE_RECORDING, RECSTATE_PAUSED }

    /// <summary>VAD leaves silence out of the recording; SDS only reports it.</summary>
    public enum enumSoundActivationSystemModes { ACTIVATIONSYSTEM_SDS, ACTIVATIONSYSTEM_VAD }

    public enum enumWasapiDeviceTypes
    {
        WASAPI_DEVICE_CAPTURE = 0,
        WASAPI_DEVICE_PLAYBACK = 1,
        DEVICE_TYPE_INPUT = 0,
        DEVICE_TYPE_LOOPBACK = 1,
    }

    public enum enumWasapiChannelModes { WASAPI_CHANMODE_ALL }
    public enum enumCoreAudioDataFlows { RenderDevices, CaptureDevices }
    public enum enumCoreAudioRoles { Default }
    public enum enumVolumeScales { VolumeScalarScaler }
    public enum enumInputChannelTypes { Unknown, Microphone, Stereo_Mix }
    public enum enumVuBandsMode { VUMETERBANDSMODE_BARS }
    public enum enumGraphicBarOrientations { Horizontal, Vertical }

    public enum enumEncodingFormats
    {
        ENC_MP3, ENC_AAC, ENC_OGG, ENC_WMA, ENC_WAV, ENC_FLAC,
        Mp3 = ENC_MP3,
    }

    public enum enumMp3EncodeModes
    {
        MP3ENCODEMODE_PRESET, MP3ENCODEMODE_CBR,
        Default = MP3ENCODEMODE_PRESET, CBR = MP3ENCODEMODE_CBR,
    }

    public enum enumMp3EncodePresets
    {
        None, MP3ENCODEPRESET_DEFAULT_64K, MP3ENCODEPRESET_DEFAULT_128K, MP3ENCODEPRESET_DEFAULT_320K,
    }

    public enum enumOggEncodeModes
    {
        OGGENCODEMODE_QUALITY, OGGENCODEMODE_ABR,
        Default = OGGENCODEMODE_QUALITY, Quality = OGGENCODEMODE_QUALITY,
    }

    public enum enumWmaEncodeModes
    {
        WMAENCODEMODE_CBR,
        CBR = WMAENCODEMODE_CBR, CbrFromBitrate = WMAENCODEMODE_CBR,
    }

    /// <summary>VBR is plain AAC by quality; HE is the high-efficiency profile.</summary>
    public enum enumAacEncodeModes
    {
        AACENCODEMODE_VBR, HE,
        Medium = AACENCODEMODE_VBR,
    }

    public enum enumFLACEncodeModes
    {
        ENCODE_MODE_COMPRESLEVEL_0 = 0, ENCODE_MODE_COMPRESLEVEL_5 = 5, ENCODE_MODE_COMPRESLEVEL_8 = 8,
    }

    public struct GRAPHIC_BAR_SETTINGS
    {
        public bool bAutomaticDrop;
        public enumGraphicBarOrientations nOrientation;
    }

    public class RecordingDurationEventArgs : EventArgs
    {
        public int nDuration;
    }

    public class RecordingSizeEventArgs : EventArgs
    {
        public int nDataSize;
    }

    public class RecordingFinalizationDoneEventArgs : EventArgs
    {
    }

    public class CoreAudioDeviceStateChangeEventArgs : EventArgs
    {
        public int nDeviceIndex;
    }

    public class CoreAudioDeviceDefaultChangeEventArgs : EventArgs
    {
        public enumCoreAudioDataFlows nDataFlow;
        public int nDeviceIndex;
    }
}
