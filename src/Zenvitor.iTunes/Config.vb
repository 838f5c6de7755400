''' <summary>
''' Config.
''' </summary>
Public Class Config
    Inherits Zenvitor.CommUtilities.Config
    ''' <summary>
    ''' Version.
    ''' </summary>
    Public Const Version As String = "20150729"
    ''' <summary>
    ''' Gets the log file path.
    ''' </summary>
    ''' <value>The log file path.</value>
    Public Shared ReadOnly Property LogFile() As String
        Get
            ' UserAppLogDir comes from the base Config; the file name is fixed, so every caller
            ' shares one log.
            Return IO.Path.Combine(UserAppLogDir, "Zenvitor.iTunes.log")
        End Get
    End Property
End Class
