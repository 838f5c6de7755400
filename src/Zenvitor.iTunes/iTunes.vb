''' <summary>
''' iTunes.
''' </summary>
Public Class iTunes
    ''' <summary>
    ''' The iTunes Application.
    ''' </summary>
    Private Shared m_iTunesApp As iTunesLib.iTunesApp = Nothing
    ''' <summary>
    ''' Gets the iTunes Application object.
    ''' </summary>
    ''' <value>The iTunes Application object.</value>
    Private Shared ReadOnly Property iTunesApp() As iTunesLib.iTunesApp
        Get
            Try
                If m_iTunesApp Is Nothing Then
                    m_iTunesApp = New iTunesLib.iTunesApp
                End If
                ' Reading Version probes the cached object; if that call throws, a new instance
                ' replaces it.
                Try
                    Dim version As String = m_iTunesApp.Version
                Catch ex As Exception
                    m_iTunesApp = New iTunesLib.iTunesApp
                End Try
                Return m_iTunesApp
            Catch ex As Exception
                Logger.Log.e(ex)
            End Try
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Determines whether iTunes is available.
    ''' </summary>
    ''' <returns><c>true</c> if the iTunes is available; otherwise, <c>false</c>.</returns>
    Public Shared Function IsAvailable() As Boolean
        ' Reading the property creates the instance if none is cached, so this check has that side
        ' effect.
        Return Not iTunesApp Is Nothing
    End Function
    ''' <summary>
    ''' Adds the file.
    ''' </summary>
    ''' <param name="FileName">File name.</param>
    ''' <returns><c>true</c>, if the file was added, <c>false</c> if failed.</returns>
    Public Shared Function AddFile(ByVal FileName As Object) As Boolean
        Try
            ' Success means the library track count rose. The returned status is ignored, so a
            ' file that adds no track gives False.
            Dim trackCountBefore As Integer = iTunes.GetInfo().TrackCount
            iTunesApp.LibraryPlaylist.AddFile(CStr(FileName))
            Dim trackCountAfter As Integer = iTunes.GetInfo().TrackCount
            If trackCountAfter > trackCountBefore Then
                Return True
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Quick Quit.
    ''' </summary>
    Public Shared Sub Quick()
        ' No handler here: with no instance, the exception reaches the caller.
        iTunesApp.Quit()
    End Sub
    ''' <summary>
    ''' Get iTunes Info.
    ''' </summary>
    ''' <returns>iTunes Info.</returns>
    Public Shared Function GetInfo() As iTunesInfo
        ' Nothing is caught here; AddFile relies on its own handler. Every call logs the result.
        Dim iTApp As iTunesLib.iTunesApp = iTunesApp
        Dim iTInfo As New iTunesInfo()
        iTInfo.Version = iTApp.Version
        iTInfo.TrackCount = iTApp.LibraryPlaylist.Tracks.Count
        iTInfo.TrackDuration = iTApp.LibraryPlaylist.Time
        Logger.Log.i(iTInfo.ToString())
        Return iTInfo
    End Function
End Class
