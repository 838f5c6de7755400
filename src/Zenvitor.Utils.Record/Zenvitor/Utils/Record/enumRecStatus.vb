Namespace Zenvitor.Utils.Record
''' <summary>
''' 录制状态
''' </summary>
Public Enum enumRecStatus
    Stopped = 0
    Rec_Stopped = 0
    Recording = 1
    Paused = 2
    Pausing = 2
End Enum
End Namespace
