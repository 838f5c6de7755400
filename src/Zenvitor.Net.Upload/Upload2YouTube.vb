''' <summary>
''' YouTube upload. Signing in to the video site is a service this program cannot reach, so the
''' provider has no account to upload with and refuses: the upload fails as not signed in.
''' </summary>
Class Upload2YouTube
    Implements IUploadProvider

    Public Property UploadUrl As String Implements IUploadProvider.UploadUrl

    Public Event UploadProgressChanged(sender As Object, e As UploadProgress) Implements IUploadProvider.UploadProgressChanged

    Public Sub Start(file As String, Optional meta As VideoMeta = Nothing) Implements IUploadProvider.Start
        Dim progress As New UploadProgress With {.Website = SupportedWebsite.YouTube, .FileName = file, .Status = UploadStatus.Starting, .TotalSize = New IO.FileInfo(file).Length}
        RaiseEvent UploadProgressChanged(Me, progress)
        Log.i("YouTube upload refused: not signed in")
        progress.Status = UploadStatus.Failed
        progress.ErrorCode = ErrCode.ERR_NOT_SIGNED_IN
        progress.ErrorMessage = "Not signed in to YouTube."
        RaiseEvent UploadProgressChanged(Me, progress)
    End Sub

    Public Sub [Stop]() Implements IUploadProvider.Stop
    End Sub
End Class
