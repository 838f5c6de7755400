Imports System.IO

Public Class Config
    ''' <summary>
    ''' The uploads' log, which the host attaches to feedback.
    ''' </summary>
    Public Shared ReadOnly Property LogFile As String = Path.Combine(Path.GetTempPath(), "Zenvitor.Net.Upload.log")
End Class

''' <summary>
''' Appends lines to Config.LogFile; a failure to write is ignored.
''' </summary>
Class Log
    Private Shared ReadOnly m_Lock As New Object()

    Public Shared Sub i(message As String)
        Write("INFO", message)
    End Sub

    Public Shared Sub e(ex As Exception)
        Write("ERRO", If(ex Is Nothing, "(no exception)", ex.ToString()))
    End Sub

    Private Shared Sub Write(level As String, message As String)
        Try
            SyncLock m_Lock
                File.AppendAllText(Config.LogFile, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2}{3}", DateTime.Now, level, message, Environment.NewLine))
            End SyncLock
        Catch
        End Try
    End Sub
End Class
