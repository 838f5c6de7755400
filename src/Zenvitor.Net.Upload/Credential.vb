''' <summary>
''' Destination settings the host keeps up to date.
''' </summary>
Public Class Credential
    Public Shared ReadOnly Property FTP As New FtpCredential()

    Public Class FtpCredential
        ''' <summary>
        ''' Host name, with or without ftp://.
        ''' </summary>
        Public Property Server As String
        Public Property Port As String
        Public Property UserName As String
        Public Property Password As String
        Public Property RemoteDir As String
    End Class
End Class
