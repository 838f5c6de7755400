Namespace Zenvitor.Utils.Record
''' <summary>
''' Stand-in for the native game capture (a hook injected into a running game): no game is
''' ever hooked, so a game recording is refused with eNoDevice.
''' </summary>
Public Class RecGame
    Shared Event HookedGameInfoUpdated()
    Shared Event HookedGameChanged()

    ''' <summary>
    ''' Makes the image file of the text shown inside the game.
    ''' </summary>
    Public Shared Property CreateGameInnerImageFileHandler As Func(Of Image, String, String)
    Public Shared ReadOnly Property HookedGameFilePath As String = ""
    Public Shared ReadOnly Property HookedGameType As Integer = 0
    Public Shared ReadOnly Property HookedGameVisualWidth As Integer = 0
    Public Shared ReadOnly Property HookedGameVisualHeight As Integer = 0

    Public Shared ReadOnly Property IsHookedGameInfoValid As Boolean
        Get
            Return HookedGameFilePath <> "" AndAlso HookedGameVisualWidth > 0 AndAlso HookedGameVisualHeight > 0
        End Get
    End Property

    Public Shared Function HookTypeToDesc(ByVal type As Integer) As String
        Return ""
    End Function

    Public Shared Function GetImageWidth() As Integer
        Return 0
    End Function

    Public Shared Function GetImageHeight() As Integer
        Return 0
    End Function

    Public Shared Sub SetGameShowingImageText(ByVal image As Image, ByVal text As String, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0,
                                              Optional ByVal fontFamily As String = Nothing, Optional ByVal fontSize As Integer = 0,
                                              Optional ByVal foreColor As Integer = 0, Optional ByVal backColor As Integer = 0)
    End Sub

    Public Shared Sub StartMonitorGame()
    End Sub

    Public Shared Sub StopMonitorGame()
    End Sub

    Public Shared Sub Uninitialize()
    End Sub
End Class
End Namespace
