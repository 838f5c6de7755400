Namespace Zenvitor.Utils.Record
Public Class Config
    Inherits Zenvitor.CommUtilities.Config

    Public Const Version As String = "20161104"

    Public Shared ReadOnly Property LogFile() As String
        Get
            Return IO.Path.Combine(UserAppLogDir, "Zenvitor.Utils.Record.log")
        End Get
    End Property

    Public Shared ReadOnly Property LogFileWXCapture() As String
        Get
            Return IO.Path.Combine(UserAppLogDir, "WXCapture.log")
        End Get
    End Property
End Class
End Namespace
