Imports System.IO
Imports System.Net

''' <summary>
''' Uploads to the FTP server in Credential.FTP, into its RemoteDir, under the file's name.
''' </summary>
Class Upload2FTP
    Implements IUploadProvider

    Public Property UploadUrl As String Implements IUploadProvider.UploadUrl

    Public Event UploadProgressChanged(sender As Object, e As UploadProgress) Implements IUploadProvider.UploadProgressChanged

    Private m_Request As FtpWebRequest = Nothing
    Private m_Stopped As Boolean = False

    Public Sub Start(file As String, Optional meta As VideoMeta = Nothing) Implements IUploadProvider.Start
        Dim progress As New UploadProgress With {.Website = SupportedWebsite.FTPServer, .FileName = file, .Status = UploadStatus.Starting, .TotalSize = New FileInfo(file).Length}
        Dim ftp = Credential.FTP
        Dim server As String = If(ftp.Server, "").Trim().TrimEnd("/"c)
        If Not server.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase) Then server = "ftp://" & server
        If Not String.IsNullOrEmpty(ftp.Port) Then server &= ":" & ftp.Port
        Dim dir As String = If(ftp.RemoteDir, "").Trim("/"c)
        UploadUrl = server & "/" & If(dir = "", "", dir & "/") & Uri.EscapeDataString(Path.GetFileName(file))
        m_Stopped = False
        RaiseEvent UploadProgressChanged(Me, progress)
        Task.Run(Sub() Send(file, progress))
    End Sub

    Private Sub Send(file As String, progress As UploadProgress)
        Try
            m_Request = CType(WebRequest.Create(UploadUrl), FtpWebRequest)
            ' A Stop that came before the request was made could not abort it: nothing is sent.
            If m_Stopped Then Throw New WebException("A task was canceled.", WebExceptionStatus.RequestCanceled)
            m_Request.Method = WebRequestMethods.Ftp.UploadFile
            m_Request.UseBinary = True
            m_Request.Credentials = New NetworkCredential(Credential.FTP.UserName, Credential.FTP.Password)
            Using source As FileStream = IO.File.OpenRead(file), target As Stream = m_Request.GetRequestStream()
                Dim buffer(65535) As Byte
                Dim read As Integer = source.Read(buffer, 0, buffer.Length)
                While read > 0 AndAlso Not m_Stopped
                    target.Write(buffer, 0, read)
                    progress.SentSize += read
                    progress.Percent = CInt(progress.SentSize * 100 \ Math.Max(progress.TotalSize, 1))
                    progress.Status = UploadStatus.Uploading
                    RaiseEvent UploadProgressChanged(Me, progress)
                    read = source.Read(buffer, 0, buffer.Length)
                End While
            End Using
            m_Request.GetResponse().Close()
            If m_Stopped Then Throw New WebException("A task was canceled.", WebExceptionStatus.RequestCanceled)
            progress.Percent = 100
            progress.URL = UploadUrl
            progress.Status = UploadStatus.Completed
            Log.i("Upload completed: " & UploadUrl)
        Catch ex As Exception
            Log.e(ex)
            progress.Status = UploadStatus.Failed
            progress.ErrorCode = If(m_Stopped, ErrCode.ERR_USER_CANCELED, ErrCode.ERR_EXCEPTION)
            progress.ErrorMessage = If(m_Stopped, "A task was canceled.", ex.Message)
        End Try
        RaiseEvent UploadProgressChanged(Me, progress)
    End Sub

    Public Sub [Stop]() Implements IUploadProvider.Stop
        m_Stopped = True
        m_Request?.Abort()
    End Sub
End Class
