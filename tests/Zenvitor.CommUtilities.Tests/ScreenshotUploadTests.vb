Imports System.IO
Imports System.Threading
Imports Zenvitor.CommUtilities.Screenshot

''' <summary>Sharing a screenshot (005's upload): the image goes to the site (the local stand-in) and its page comes back.</summary>
Public Class ScreenshotUploadTests
    Private Shared ReadOnly Server As CloudApiServer.CloudApiServer = CloudApiServer.CloudApiServer.Shared

    Private Shared Function Upload(info As ImageInfo, lastProgress As Integer()) As UploadCompletedEventArgs
        Dim done As New ManualResetEventSlim()
        Dim result As UploadCompletedEventArgs = Nothing
        Dim uploader As New ScreenshotUploader(info)
        AddHandler uploader.OnUploadProgressChanged, Sub(s, e) lastProgress(0) = e.ProgressPercentage
        AddHandler uploader.OnUploadFileCompleted, Sub(s, e)
                                                       result = e
                                                       done.Set()
                                                   End Sub
        uploader.StartUpload()
        Assert.True(done.Wait(30000))
        Return result
    End Function

    <Fact>
    Public Sub AnImageIsUploadedAndItsPageComesBack()
        Assert.NotNull(Server)
        Dim file As String = Path.Combine(Path.GetTempPath(), "005-shot-" & Path.GetRandomFileName() & ".png")
        IO.File.WriteAllBytes(file, New Byte() {&H89, &H50, &H4E, &H47, 1, 2, 3, 4})
        Try
            Dim progress(0) As Integer
            Dim result = Upload(New ImageInfo With {.FileName = file, .Title = "Shot"}, progress)
            Assert.Null(result.Error)
            Assert.False(String.IsNullOrEmpty(result.Url))
            Assert.Equal(100, progress(0))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AMissingFileEndsWithAnError()
        Assert.NotNull(Server)
        Dim result = Upload(New ImageInfo With {.FileName = Path.Combine(Path.GetTempPath(), "005-no-such-shot.png")}, New Integer(0) {})
        Assert.NotNull(result.Error)
        Assert.Null(result.Url)
    End Sub
End Class
