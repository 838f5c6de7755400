Namespace Zenvitor.Utils.Record
''' <summary>
''' 音频输入. The callers name each input in several ways: the aliases share one value.
''' </summary>
Public Enum enumAudioInput
    None = 0
    El_None = 0
    va_no_audio = 0
    System = 1
    SystemAudio = 1
    Line1 = 1
    El_System = 1
    va_system = 1
    AudioInput_System = 1
    Microphone = 2
    El_Microphone = 2
    va_microphone = 2
    AudioInput_Mic = 2
    Both = 3
    El_Both = 3
    va_2_input = 3
    AudioInput_System_Mic = 3
End Enum
End Namespace
