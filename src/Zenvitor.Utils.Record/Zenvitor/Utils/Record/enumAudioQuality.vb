Namespace Zenvitor.Utils.Record
''' <summary>
''' 音频质量级别
''' </summary>
Public Enum enumAudioQuality
    High = 0
    Standard = 1
    Low = 2
    Custom = 3
End Enum
End Namespace
