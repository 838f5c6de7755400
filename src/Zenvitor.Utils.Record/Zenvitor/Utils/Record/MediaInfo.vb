Namespace Zenvitor.Utils.Record
''' <summary>
''' A finished recording: its file, length in seconds and size in bytes.
''' </summary>
Public Class MediaInfo
    Public Property FileName As String = ""
    Public Property Duration As Long = 0
    Public Property SizeBytes As Long = 0

    Public Overrides Function ToString() As String
        Return String.Format("{0}: {1} s, {2} bytes", FileName, Duration, SizeBytes)
    End Function
End Class
End Namespace
