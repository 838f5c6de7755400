' Uploads one file to a web server with an HTTP POST and reports its state through a single
' UploadProgress object, which is changed in place and raised again after each change. Start
' checks the URL, creates the client, attaches the progress and completion handlers, and begins
' the asynchronous upload. UploadFileCompleted sets the final outcome. Stop cancels through the
' same client, and the completion handler then reports the cancellation.
Imports System.IO
Imports System.Net
Imports System.Text
Class Upload2WebServer
    Implements IUploadProvider

#Region "IUploadProvider"

    Public Property UploadUrl As String Implements IUploadProvider.UploadUrl 

    Public Event UploadProgressChanged(sender As Object, e As UploadProgress) Implements IUploadProvider.UploadProgressChanged
#End Region

    Private m_Stopped As Boolean = False
    Private m_File As String = String.Empty
    Private m_wc As XWebClient = Nothing
    Private m_Progress As UploadProgress = Nothing    'Progress
    ''' <summary>
    ''' Holds the last computed percentage, including the -1 used when progress can't be computed.
    ''' </summary>
    Private m_currentPercent As Short = -1
    Public Sub New()
    End Sub

    Public Sub Start(file As String, Optional meta As VideoMeta = Nothing) Implements IUploadProvider.Start
        m_Progress = New UploadProgress()
        m_Progress.Website = SupportedWebsite.WebServer
        m_Progress.FileName = file
        m_Progress.Status = UploadStatus.Starting
        ' The file must exist at this point, because this read sits outside both Try blocks.
        m_Progress.TotalSize = New FileInfo(file).Length
        RaiseEvent UploadProgressChanged(Me, m_Progress)
        Log.i(String.Format("File size: {0}", m_Progress.TotalSize))

        Dim uri As Uri = Nothing
        Try
            ' An invalid or empty UploadUrl ends Start here with a Failed status, and no client is
            ' created.
            uri = New Uri(UploadUrl)
        Catch ex As Exception
            Log.e(ex)
            m_Progress.ErrorCode = ErrCode.ERR_EXCEPTION
            m_Progress.ErrorMessage = ex.Message
            m_Progress.Status = UploadStatus.Failed
            RaiseEvent UploadProgressChanged(Me, m_Progress)
            Return
        End Try

        m_File = file
        m_Stopped = False
        Try
            m_wc = New XWebClient()
            AddHandler m_wc.UploadProgressChanged,
                Sub(s As Object, e As UploadProgressChangedEventArgs)
                    ' Example: 512 of 2048 bytes sent gives 25. A negative total gives a negative
                    ' ratio, which is clamped to -1 and not reported below.
                    Dim percent As Short = CShort(Math.Max(-1.0, CDbl(e.BytesSent) / CDbl(e.TotalBytesToSend) * 100.0))
                    m_currentPercent = percent
                    If percent >= 0 Then
                        m_Progress.Percent = percent
                        m_Progress.SentSize = e.BytesSent
                        m_Progress.Status = UploadStatus.Uploading
                        RaiseEvent UploadProgressChanged(Me, m_Progress)
                    End If
                End Sub
            AddHandler m_wc.UploadFileCompleted, AddressOf UploadFileCompleted
            m_wc.UploadFileAsync(uri, "POST", m_File)
        Catch ex As Exception
            Log.e(ex)
            m_Progress.ErrorCode = ErrCode.ERR_EXCEPTION
            m_Progress.ErrorMessage = ex.Message
            m_Progress.Status = UploadStatus.Failed
            RaiseEvent UploadProgressChanged(Me, m_Progress)
        End Try
    End Sub

    Private Sub UploadFileCompleted(s As Object, e As Object)
        ' Percent is set to 100 for every outcome, including failure and cancellation.
        m_Progress.Percent = 100.0
        ' The argument is late-bound, so Cancelled, Result and Error are resolved at run time.
        If Not e.Cancelled Then
            If m_wc.LastException IsNot Nothing Then
                Log.e(m_wc.LastException)
                m_Progress.ErrorCode = ErrCode.ERR_EXCEPTION
                m_Progress.ErrorMessage = m_wc.LastException.Message
                m_Progress.Status = UploadStatus.Failed
            Else
                m_Progress.Status = UploadStatus.Completed
                Log.i("Upload completed")
                If e.Result IsNot Nothing Then
                    m_Progress.ResponseContent = Encoding.UTF8.GetString(e.Result)
                    Log.i(String.Format("Server Response: {0}", m_Progress.ResponseContent))
                End If
            End If
        Else
            Log.e(e.Error)
            ' The message set by Stop is kept, and the cancellation is reported by the event
            ' raised at the end.
            m_Progress.ErrorCode = ErrCode.ERR_USER_CANCELED
            m_Progress.Status = UploadStatus.Failed
        End If
        RaiseEvent UploadProgressChanged(Me, m_Progress)
    End Sub

    Public Sub [Stop]() Implements IUploadProvider.Stop
        m_Stopped = True
        ' Calling Stop before Start, or after a URL failure, does nothing beyond setting the flag.
        If m_wc Is Nothing Then Return
        m_wc.CancelAsync()
        ' No event is raised here, so listeners see this status only once the completion handler
        ' runs.
        m_Progress.Status = UploadStatus.Failed
        m_Progress.ErrorCode = ErrCode.ERR_USER_CANCELED
        m_Progress.ErrorMessage = "A task was canceled."
    End Sub

End Class
