''' <summary>
''' Uploads a file to one of the supported destinations and relays its progress.
''' </summary>
Public Class Uploader
    Private m_Provider As IUploadProvider = Nothing

    Public Event UploadProgressChanged(sender As Object, e As UploadProgress)

    ''' <param name="icon">Icon of the windows an upload may show.</param>
    Public Sub New(icon As Icon)
        Me.Icon = icon
    End Sub

    Public Property Icon As Icon

    ''' <summary>
    ''' Where a WebServer upload posts the file.
    ''' </summary>
    Public Property UploadUrl As String

    ''' <summary>
    ''' Starts the upload and returns; a missing file throws.
    ''' </summary>
    Public Sub Start(website As SupportedWebsite, file As String, meta As VideoMeta)
        Select Case website
            Case SupportedWebsite.WebServer
                m_Provider = New Upload2WebServer() With {.UploadUrl = UploadUrl}
            Case SupportedWebsite.FTPServer
                m_Provider = New Upload2FTP()
            Case Else
                m_Provider = New Upload2YouTube()
        End Select
        AddHandler m_Provider.UploadProgressChanged, Sub(s As Object, e As UploadProgress) RaiseEvent UploadProgressChanged(Me, e)
        Log.i(String.Format("Upload to {0}: {1}", website, file))
        m_Provider.Start(file, meta)
    End Sub

    Public Sub [Stop]()
        m_Provider?.Stop()
    End Sub

    ''' <summary>
    ''' The video site's categories in a language; Nothing, since the site's API needs a signed-in
    ''' account.
    ''' </summary>
    Public Shared Function GetYouTubeCategory(lang As String) As YouTubeCategory()
        Return Nothing
    End Function
End Class
