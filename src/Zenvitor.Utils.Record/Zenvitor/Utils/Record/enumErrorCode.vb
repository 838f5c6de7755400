Namespace Zenvitor.Utils.Record
''' <summary>
''' 错误代码. Only NoError is success.
''' </summary>
Public Enum enumErrorCode
    NoError = 0
    eLowDiskSpace = 1
    eNoDevice = 2
    eFolderNotWritable = 3
    eException = 4
End Enum
End Namespace
