''' <summary>
''' What a video site shows with an uploaded video.
''' </summary>
Public Class VideoMeta
    Public Property Title As String
    Public Property Description As String
    Public Property Category As YouTubeCategory
    Public Property Tag As String
    Public Property IsPublic As Boolean
End Class

Public Class YouTubeCategory
    Public Property ID As Integer
End Class
