''' <summary>
''' 音频输入设备
''' System默认是系统默认的音频输入设备
''' </summary>
Public Enum enumAudioInput
    ''' <summary>
    ''' Zero, so an unset value selects the system default input.
    ''' </summary>
    System = 0
    Microphone = 1
    Both = 2
End Enum
