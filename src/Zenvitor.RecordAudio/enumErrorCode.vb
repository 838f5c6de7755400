''' <summary>
''' 错误代码
''' </summary>
Public Enum enumErrorCode
    ''' <summary>
    ''' Zero means success; each nonzero value names a failure category.
    ''' </summary>
    ERR_NO_ERROR = 0
    ERR_EXCEPTION = 1
    ERR_NOT_READY = 2
    ERR_NO_DEVICE = 3
    ERR_RECORDER_INTERNAL = 4
    ERR_FOLDER_NOT_WRITABLE = 5

End Enum
