''' <summary>
''' Config.
''' </summary>
Public Class Config
    Inherits Zenvitor.CommUtilities.Config
    ''' <summary>
    ''' The log file.
    ''' </summary>
    Public Shared ReadOnly Property LogFile() As String
        Get
            Return IO.Path.Combine(UserAppLogDir, "Zenvitor.AudioEditor.log")
        End Get
    End Property
End Class
