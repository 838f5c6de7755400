''' <summary>
''' 音频质量级别
''' </summary>
Public Enum enumAudioQuality
    ''' <summary>
    ''' High is zero, so an unset value means High, not Standard.
    ''' </summary>
    High = 0
    Standard = 1
    Low = 2
    Custom = 3
End Enum
