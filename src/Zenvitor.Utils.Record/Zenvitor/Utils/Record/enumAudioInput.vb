Namespace Zenvitor.Utils.Record
''' <summary>
''' 音频输入. The callers name each input in several ways: the aliases share one value. 005 reads
''' ToString as None, System, Microphone or Both; of names that share a value ToString gives the
''' one a binary search of the declared order meets, so those four stand at the 2nd, 9th, 13th
''' and 15th place.
''' </summary>
Public Enum enumAudioInput
    El_None = 0
    None = 0
    va_no_audio = 0
    SystemAudio = 1
    Line1 = 1
    El_System = 1
    va_system = 1
    AudioInput_System = 1
    System = 1
    El_Microphone = 2
    va_microphone = 2
    AudioInput_Mic = 2
    Microphone = 2
    El_Both = 3
    Both = 3
    va_2_input = 3
    AudioInput_System_Mic = 3
End Enum
End Namespace
