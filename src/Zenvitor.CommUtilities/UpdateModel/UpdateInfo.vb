' Carries the details of one available update as mutable values: paths, download location and
' hash, note and notice texts, the new version, and apps to stop and start. The constructor sets
' every string to empty but leaves the version and the kill-path array as Nothing, so callers must
' test those two before use.
Namespace UpdateModel

Friend Class UpdateInfo

    Private m_Note As String
    Private m_Notice As String

    ''' <summary>
    ''' Note and Notice are set through their setter methods and the rest through properties. The ""
    ''' given to FullUpdate, InstallType and UrlWithArgs is the same value as String.Empty.
    ''' </summary>
    Public Sub New()
        SetNote(String.Empty)
        ExecutablePath = String.Empty
        Zip7Path = String.Empty
        DownloadURL = String.Empty
        MD5 = String.Empty
        FullUpdate = ""
        SetNotice(String.Empty)
        Advertisement = String.Empty
        AvalibleVersion = Nothing
        InstallType = ""
        OpenURL = String.Empty
        UpdateURL = String.Empty
        UrlWithArgs = ""
        KillAppFullPaths = Nothing
        StartAppFullPath = String.Empty
    End Sub

    Public Function GetNote() As String
        Return m_Note
    End Function

    Public Sub SetNote(ByVal value As String)
        m_Note = value
    End Sub

    Public Property ExecutablePath As String

    Public Property Zip7Path As String

    Public Property DownloadURL As String

    Public Property MD5 As String

    Public Property FullUpdate As String

    Public Function GetNotice() As String
        Return m_Notice
    End Function

    Public Sub SetNotice(ByVal value As String)
        m_Notice = value
    End Sub

    Public Property Advertisement As String

    Public Property AvalibleVersion As System.Version

    Friend Function GetAvailableVersionText() As String
        If AvalibleVersion IsNot Nothing Then
            Return AvalibleVersion.ToString()
        Else
            Return String.Empty
        End If
    End Function

    Public Property InstallType As String

    Public Property OpenURL As String

    Public Property UpdateURL As String

    Friend Property UrlWithArgs As String

    Friend Property KillAppFullPaths As String()

    Friend Property StartAppFullPath As String

End Class

End Namespace
