''' <summary>
''' One upload destination: Start sends a file to UploadUrl and reports through
''' UploadProgressChanged until a final status (Completed/Success or Failed); Stop cancels it.
''' </summary>
Interface IUploadProvider
    Property UploadUrl As String
    Event UploadProgressChanged(sender As Object, e As UploadProgress)
    Sub Start(file As String, Optional meta As VideoMeta = Nothing)
    Sub [Stop]()
End Interface
