''' <summary>
''' iTunes Info.
''' </summary>
Public Class iTunesInfo
    ''' <summary>
    ''' Gets or sets the Version.
    ''' </summary>
    ''' <value>The version.</value>
    Public Property Version() As String = String.Empty
    ''' <summary>
    ''' Gets or sets the Track count.
    ''' </summary>
    ''' <value>The track count.</value>
    Public Property TrackCount() As Integer = 0
    ''' <summary>
    ''' Gets or sets the Track duration.
    ''' </summary>
    ''' <value>The track duration.</value>
    Public Property TrackDuration() As String = String.Empty
    ''' <summary>
    ''' Returns a String that represents the current Object.
    ''' </summary>
    ''' <returns>A String that represents the current Object.</returns>
    Public Overrides Function ToString() As String
        ' GetInfo logs this text. Before assignment it shows an empty version, a zero count and an
        ' empty duration. The duration is printed exactly as the player reports it.
        Return String.Format("Version:{0}, TrackCount:{1}, TrackDuration:{2}", [Version], TrackCount, TrackDuration)
    End Function
End Class
