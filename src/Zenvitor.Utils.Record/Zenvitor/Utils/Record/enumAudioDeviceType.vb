Namespace Zenvitor.Utils.Record
''' <summary>
''' Playback (system sound) or recording (microphone) device; Multi is a device that mixes both.
''' </summary>
Public Enum enumAudioDeviceType
    Output = 0
    SystemSound = 0
    Sound = 0
    Speaker = 0
    Sys_Audio = 0
    AudioOutput = 0
    SpeakerRender = 0
    Input = 1
    Microphone = 1
    AudioInput = 1
    MicrophoneCapture = 1
    Multi = 2
End Enum
End Namespace
