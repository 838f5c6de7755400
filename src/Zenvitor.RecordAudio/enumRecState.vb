''' <summary>
''' 录音状态
''' </summary>
Public Enum enumRecState
    ''' <summary>
    ''' STATE_ERROR is zero, so an unset state reads as error.
    ''' </summary>
    STATE_ERROR = 0
    STATE_RECORDING = 1
    STATE_PAUSED = 2
    STATE_STOPPED = 3
End Enum
