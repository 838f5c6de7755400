Imports System.IO

Namespace Zenvitor.CommUtilities
''' <summary>
''' A plain text log: one line per entry with time, level and text. Entries from all threads are
''' written in turn.
''' </summary>
Public Class Log
    Private Const MaxSize As Long = 5 * 1024 * 1024
    Private Shared ReadOnly m_lock As New Object
    Private ReadOnly m_file As String
    Private ReadOnly m_version As String

    Public Sub New(file As String, version As String)
        m_file = file
        m_version = version
    End Sub

    ''' <summary>
    ''' Starts the file anew once it is past MaxSize, then records the version of the writer.
    ''' </summary>
    Public Sub Check()
        SyncLock m_lock
            Try
                If File.Exists(m_file) AndAlso New FileInfo(m_file).Length > MaxSize Then
                    File.Delete(m_file)
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        Write("I", "Version: " & m_version)
    End Sub

    Public Sub i(msg As String)
        Write("I", msg)
    End Sub

    Public Sub i(className As String, methodName As String, msg As String)
        Write("I", String.Format("{0}.{1}: {2}", className, methodName, msg))
    End Sub

    Public Sub w(msg As String)
        Write("W", msg)
    End Sub

    Public Sub w(className As String, methodName As String, msg As String)
        Write("W", String.Format("{0}.{1}: {2}", className, methodName, msg))
    End Sub

    ''' <summary>
    ''' Takes an exception or a text.
    ''' </summary>
    Public Sub e(obj As Object)
        Write("E", If(obj Is Nothing, "", obj.ToString()))
    End Sub

    Public Sub e(className As String, methodName As String, msg As String)
        Write("E", String.Format("{0}.{1}: {2}", className, methodName, msg))
    End Sub

    Private Sub Write(level As String, text As String)
        SyncLock m_lock
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(m_file))
                File.AppendAllText(m_file, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}{3}", Date.Now, level, text, Environment.NewLine))
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub
End Class

''' <summary>
''' The log of this library itself.
''' </summary>
Public Class Logger
    Private Shared m_log As Log = Nothing

    Friend Shared ReadOnly Property Log As Log
        Get
            If m_log Is Nothing Then
                m_log = New Log(Config.CommUtilitiesLogFile, GetType(Logger).Assembly.GetName().Version.ToString())
                m_log.Check()
            End If
            Return m_log
        End Get
    End Property

    Friend Shared Sub e(obj As Object)
        Log.e(obj)
    End Sub
End Class
End Namespace
