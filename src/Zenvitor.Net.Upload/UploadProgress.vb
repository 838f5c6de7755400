''' <summary>
''' State of one upload, changed in place and passed with every progress event.
''' </summary>
Public Class UploadProgress
    Public Property Website As SupportedWebsite
    Public Property FileName As String
    Public Property Status As UploadStatus
    Public Property TotalSize As Long
    Public Property SentSize As Long
    ''' <summary>
    ''' 0 to 100.
    ''' </summary>
    Public Property Percent As Integer
    Public Property ErrorCode As ErrCode
    Public Property ErrorMessage As String
    ''' <summary>
    ''' The server's answer to a web-server upload.
    ''' </summary>
    Public Property ResponseContent As String
    ''' <summary>
    ''' Where the uploaded file can be found, when the destination tells.
    ''' </summary>
    Public Property URL As String
End Class

Public Enum UploadStatus
    Starting
    Uploading
    Completed
    Failed
    ''' <summary>
    ''' The name the recorder waits for: the same status as Completed.
    ''' </summary>
    Success = Completed
End Enum

Public Enum SupportedWebsite
    WebServer
    FTPServer
    YouTube
End Enum

Public Enum ErrCode
    ERR_NONE = 0
    ERR_EXCEPTION = 1
    ERR_USER_CANCELED = 2
    ERR_NOT_SIGNED_IN = 3
End Enum
