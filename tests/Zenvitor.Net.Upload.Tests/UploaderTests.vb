Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Uploads through the Uploader to the local stand-in server, and to an FTP server that refuses or is never reached.
''' </summary>
Public Class UploaderTests
    Private Shared ReadOnly Server As CloudApiServer.CloudApiServer = CloudApiServer.CloudApiServer.Shared

    Private Shared Function MakeFile(size As Integer) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".mp4")
        Dim data(size - 1) As Byte
        Dim random As New Random()
        random.NextBytes(data)
        IO.File.WriteAllBytes(file, data)
        Return file
    End Function

    ''' <summary>
    ''' Starts the upload (and stops it at once when asked) and gives every status it reports, up
    ''' to the final one.
    ''' </summary>
    Private Shared Function Run(uploader As Uploader, website As SupportedWebsite, file As String, Optional [stop] As Boolean = False) As List(Of UploadProgress)
        Dim reports As New List(Of UploadProgress)
        Dim done As New ManualResetEventSlim()
        AddHandler uploader.UploadProgressChanged,
            Sub(s As Object, e As UploadProgress)
                SyncLock reports
                    reports.Add(New UploadProgress With {.Status = e.Status, .Percent = e.Percent, .ErrorCode = e.ErrorCode, .ErrorMessage = e.ErrorMessage, .ResponseContent = e.ResponseContent})
                End SyncLock
                If e.Status = UploadStatus.Success OrElse e.Status = UploadStatus.Failed Then done.Set()
            End Sub
        uploader.Start(website, file, Nothing)
        If [stop] Then uploader.Stop()
        Assert.True(done.Wait(TimeSpan.FromSeconds(60)), "no final status")
        Return reports
    End Function

    <Fact>
    Public Sub UploadsToTheWebServerToTheEnd()
        Dim file As String = MakeFile(3 * 1024 * 1024)
        Dim uploader As New Uploader(Nothing) With {.UploadUrl = Server.BaseAddress & "web/upload"}

        Dim reports = Run(uploader, SupportedWebsite.WebServer, file)

        ' Under Mono the web client gives no total size with its progress, and the provider reports
        ' no percentage it cannot compute: the first report and the last are the ones to check.
        Assert.Equal(UploadStatus.Starting, reports.First().Status)
        Dim final = reports.Last()
        Assert.Equal(UploadStatus.Success, final.Status)
        Assert.Equal(100, final.Percent)
        Dim url As String = Newtonsoft.Json.Linq.JObject.Parse(final.ResponseContent)("data")("url")
        Assert.Equal(IO.File.ReadAllBytes(file), New WebClient().DownloadData(url))
    End Sub

    <Fact>
    Public Sub AStoppedUploadIsCanceled()
        Dim file As String = MakeFile(30 * 1024 * 1024)
        Dim uploader As New Uploader(Nothing) With {.UploadUrl = Server.BaseAddress & "web/upload"}

        Dim final = Run(uploader, SupportedWebsite.WebServer, file, True).Last()

        Assert.Equal(UploadStatus.Failed, final.Status)
        Assert.Equal(ErrCode.ERR_USER_CANCELED, final.ErrorCode)
    End Sub

    <Fact>
    Public Sub AnFtpUploadFailsCleanlyWhenTheServerRefusesTheLogin()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim ftpServer = Task.Run(
            Sub()
                Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                    Dim reader As New StreamReader(stream)
                    Dim writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                    writer.WriteLine("220 ready")
                    reader.ReadLine()
                    writer.WriteLine("331 password please")
                    reader.ReadLine()
                    writer.WriteLine("530 Login incorrect.")
                    reader.ReadLine()
                End Using
            End Sub)
        Credential.FTP.Server = "127.0.0.1"
        Credential.FTP.Port = CType(listener.LocalEndpoint, IPEndPoint).Port.ToString()
        Credential.FTP.UserName = "user"
        Credential.FTP.Password = "wrong"
        Credential.FTP.RemoteDir = "videos"

        Dim final = Run(New Uploader(Nothing), SupportedWebsite.FTPServer, MakeFile(1024)).Last()

        listener.Stop()
        Assert.Equal(UploadStatus.Failed, final.Status)
        Assert.Equal(ErrCode.ERR_EXCEPTION, final.ErrorCode)
        Assert.Contains("530", final.ErrorMessage)
    End Sub

    <Fact>
    Public Sub AnFtpUploadStoppedBeforeItStartsSendsNothing()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Credential.FTP.Server = "127.0.0.1"
        Credential.FTP.Port = CType(listener.LocalEndpoint, IPEndPoint).Port.ToString()
        Dim uploader As New Uploader(Nothing)
        ' The Starting report comes before the send begins, so this Stop comes first.
        AddHandler uploader.UploadProgressChanged, Sub(s As Object, e As UploadProgress) If e.Status = UploadStatus.Starting Then uploader.Stop()

        Dim final = Run(uploader, SupportedWebsite.FTPServer, MakeFile(1024 * 1024)).Last()

        Dim reached As Boolean = listener.Pending()
        listener.Stop()
        Assert.False(reached, "the FTP server was reached")
        Assert.Equal(UploadStatus.Failed, final.Status)
        Assert.Equal(ErrCode.ERR_USER_CANCELED, final.ErrorCode)
    End Sub

    <Fact>
    Public Sub AWebServerUploadWithNoUrlFailsAndCanBeStopped()
        Dim final = Run(New Uploader(Nothing), SupportedWebsite.WebServer, MakeFile(1024), True).Last()

        Assert.Equal(UploadStatus.Failed, final.Status)
        Assert.Equal(ErrCode.ERR_EXCEPTION, final.ErrorCode)
    End Sub
End Class
