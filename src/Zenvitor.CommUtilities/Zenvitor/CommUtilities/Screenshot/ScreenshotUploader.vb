Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Zenvitor.CommUtilities.Services.Http

Namespace Zenvitor.CommUtilities.Screenshot
    ''' <summary>An image for the screenshot-sharing site and the details of its page.</summary>
    Public Class ImageInfo
        Public Property FileName As String
        Public Property Title As String
        Public Property Password As String
        Public Property Language As String
        Public Property Author As String
    End Class

    ''' <summary>The end of an upload: Error when it failed (or was cancelled), else the page's Url.</summary>
    Public Class UploadCompletedEventArgs
        Inherits EventArgs

        Public Property [Error] As Exception
        Public Property Url As String
    End Class

    ''' <summary>
    ''' Uploads one image to the screenshot-sharing site as a form (image file, title, password,
    ''' language, author) through HttpHelper, so ZENVITOR_SERVER sends it to the local stand-in.
    ''' The site answers {status, message, data: {url}}; status 200 is success (the local
    ''' stand-in's web upload route, stubs/CloudApiServer/WebUploadRoutes.cs, answers so).
    ''' </summary>
    Public Class ScreenshotUploader
        ''' <summary>The site's upload address (a placeholder host).</summary>
        Public Shared Property UploadUrl As String = "https://imageshare.example/web/upload"

        Private ReadOnly info As ImageInfo
        Private canceled As Boolean

        Public Sub New(info As ImageInfo)
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))
            Me.info = info
        End Sub

        Public Event OnUploadProgressChanged As EventHandler(Of ProgressChangedEventArgs)
        Public Event OnUploadFileCompleted As EventHandler(Of UploadCompletedEventArgs)

        ''' <summary>Starts the upload on a worker thread; the events come from that thread.</summary>
        Public Sub StartUpload()
            Task.Run(Function() Upload())
        End Sub

        ''' <summary>The upload is not stopped on the wire; its end is reported as cancelled.</summary>
        Public Sub CancelUpload()
            Volatile.Write(canceled, True)
        End Sub

        Private Async Function Upload() As Task
            Dim args As New UploadCompletedEventArgs()
            Try
                RaiseEvent OnUploadProgressChanged(Me, New ProgressChangedEventArgs(0, info))
                Dim form As New List(Of KeyValue) From {
                    New KeyValue("file", Path.GetFileName(info.FileName), info.FileName),
                    New KeyValue("title", If(info.Title, "")),
                    New KeyValue("password", If(info.Password, "")),
                    New KeyValue("language", If(info.Language, "")),
                    New KeyValue("author", If(info.Author, ""))
                }
                Using result As HttpResult = Await HttpHelper.MutiFormDataPost(UploadUrl, form)
                    If result.Exception IsNot Nothing Then Throw result.Exception
                    Dim json As JObject = JObject.Parse(If(result.Html, ""))
                    Dim status As Integer? = json.Value(Of Integer?)("status")
                    If Not status.HasValue OrElse status.Value <> 200 Then
                        Throw New InvalidOperationException(If(json.Value(Of String)("message"), "Upload refused, HTTP " & result.StatusCode & "."))
                    End If
                    args.Url = If(json("data")?.Value(Of String)("url"), "")
                End Using
                If Volatile.Read(canceled) Then Throw New OperationCanceledException()
                RaiseEvent OnUploadProgressChanged(Me, New ProgressChangedEventArgs(100, info))
            Catch e As Exception
                args.Error = e
            End Try
            RaiseEvent OnUploadFileCompleted(Me, args)
        End Function
    End Class
End Namespace
