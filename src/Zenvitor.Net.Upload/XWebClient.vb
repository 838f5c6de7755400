Imports System.Net

''' <summary>
''' A WebClient that keeps the error of its last finished upload in LastException (Nothing after
''' a success or a cancel).
''' </summary>
Class XWebClient
    Inherits WebClient

    Public Property LastException As Exception

    Protected Overrides Sub OnUploadFileCompleted(e As UploadFileCompletedEventArgs)
        LastException = If(e.Cancelled, Nothing, e.Error)
        MyBase.OnUploadFileCompleted(e)
    End Sub
End Class
