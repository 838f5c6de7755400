''' <summary>
''' Separates playback devices (value 0) from recording devices (value 1).
''' </summary>
Public Enum enumAudioDeviceType
    Playback = 0
    Recording = 1
End Enum
