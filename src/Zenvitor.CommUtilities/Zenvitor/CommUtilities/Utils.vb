Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq
Imports V2 = Zenvitor.CommUtilities.Base.V2.Helpers

Namespace Zenvitor.CommUtilities
''' <summary>
''' Helpers shared by this library and the parts built on it (013 inherits it). Where the C#
''' Base.V2 library holds the same helper, the call is handed on to it.
''' </summary>
Public Class Utils
    Public Shared Sub OpenFile(file As String)
        V2.Utils.OpenFile(file)
    End Sub

    Public Shared Function GetJsonValueFromKey(json As JObject, key As String, Optional defaultValue As Object = Nothing) As Object
        Return V2.Utils.GetJsonValueFromKey(json, key, defaultValue)
    End Function

    ''' <summary>
    ''' The version without its trailing zero parts, Major.Minor at least: 2.1.0.0 gives "2.1",
    ''' 2.1.3.0 gives "2.1.3"; Nothing gives "".
    ''' </summary>
    Public Shared Function GetVer(ver As Version) As String
        If ver Is Nothing Then Return String.Empty
        Dim parts As New List(Of Integer)({ver.Major, ver.Minor, Math.Max(ver.Build, 0), Math.Max(ver.Revision, 0)})
        While parts.Count > 2 AndAlso parts(parts.Count - 1) = 0
            parts.RemoveAt(parts.Count - 1)
        End While
        Return String.Join(".", parts)
    End Function

    Public Shared Function GetStringFromStream(stream As Stream) As String
        Return V2.Utils.GetStringFromStream(stream)
    End Function

    ''' <summary>
    ''' An embedded resource named "&lt;assembly name&gt;.&lt;name&gt;" of the given assembly, or
    ''' of the caller's when none is given.
    ''' </summary>
    Public Shared Function GetResource(name As String, asm As Assembly) As Stream
        Return V2.Utils.GetResource(name, If(asm, Assembly.GetCallingAssembly()))
    End Function

    Public Shared Function GetFileVersion(file As String) As String
        Return V2.Utils.GetFileVersion(file)
    End Function

    Public Shared Function GetFileModifyDate(file As String) As String
        If Not IO.File.Exists(file) Then Return String.Empty
        Return IO.File.GetLastWriteTime(file).ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Lets the embedded browser run the account pages' scripts: allows active scripting (1400)
    ''' in the Internet zone for the current user.
    ''' </summary>
    Public Shared Sub EnableInternetExplorerActiveScripting()
        Try
            Using key = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\Zones\3")
                key.SetValue("1400", 0, RegistryValueKind.DWord)
            End Using
        Catch ex As Exception
            Logger.e(ex)
        End Try
    End Sub

    Public Shared Function GetUniqID() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>
    ''' The file name itself when free, else the first free "name(n).ext", n from 1.
    ''' </summary>
    Public Shared Function GetNoDuplicateName(file As String) As String
        Dim result As String = file
        Dim n As Integer = 1
        While IO.File.Exists(result) OrElse Directory.Exists(result)
            result = Path.Combine(Path.GetDirectoryName(file), String.Format("{0}({1}){2}", Path.GetFileNameWithoutExtension(file), n, Path.GetExtension(file)))
            n += 1
        End While
        Return result
    End Function

    ''' <summary>
    ''' True when a file can be created in the folder (which is created if missing).
    ''' </summary>
    Public Shared Function IsForderWritable(dir As String) As Boolean
        Try
            Directory.CreateDirectory(dir)
            Dim probe As String = Path.Combine(dir, GetUniqID() & ".tmp")
            IO.File.WriteAllText(probe, "")
            IO.File.Delete(probe)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function MD5(str As String, Optional code As Short = 32) As String
        Return V2.Utils.MD5(str, code)
    End Function

    Public Shared Sub SendFileToRecycleBin(file As String)
        FileIO.FileSystem.DeleteFile(file, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
    End Sub

    Public Shared Sub SendDirToRecycleBin(dir As String)
        FileIO.FileSystem.DeleteDirectory(dir, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
    End Sub

    ''' <summary>
    ''' Seconds as "hh:mm:ss"; with omitZeroHours, "mm:ss" below one hour.
    ''' </summary>
    Public Shared Function FormatTimeFromSecond2String(seconds As Integer, omitZeroHours As Boolean) As String
        Dim t As TimeSpan = TimeSpan.FromSeconds(seconds)
        If omitZeroHours AndAlso t.TotalHours < 1 Then
            Return String.Format("{0:00}:{1:00}", t.Minutes, t.Seconds)
        End If
        Return String.Format("{0:00}:{1:00}:{2:00}", Math.Floor(t.TotalHours), t.Minutes, t.Seconds)
    End Function

    ''' <summary>
    ''' Bytes in the largest unit that keeps the value at 1 or more, e.g. 1536 gives "1.5 KB".
    ''' </summary>
    Public Shared Function FormatSizeFromByte(size As Long, decimals As Integer) As String
        Dim units As String() = {"B", "KB", "MB", "GB", "TB"}
        Dim value As Double = size
        Dim u As Integer = 0
        While value >= 1024 AndAlso u < units.Length - 1
            value /= 1024
            u += 1
        End While
        Return Math.Round(value, decimals).ToString() & " " & units(u)
    End Function

    Public Class Base64
        Inherits V2.Utils.Base64
    End Class

    ''' <summary>
    ''' Reads and writes Windows-style INI files ("[Section]" lines, then "Key=Value" lines).
    ''' </summary>
    Public Class INI
        Public Shared Function GetINI(Section As String, Key As String, Value As String, FileName As String) As String
            Dim lines As List(Of String) = ReadLines(FileName)
            Dim at As Integer = FindKey(lines, Section, Key)
            If at < 0 Then Return Value
            Return lines(at).Substring(lines(at).IndexOf("="c) + 1).Trim()
        End Function

        Public Shared Function WriteINI(Section As String, Key As String, Value As String, FileName As String) As Long
            Dim lines As List(Of String) = ReadLines(FileName)
            Dim at As Integer = FindKey(lines, Section, Key)
            If at >= 0 Then
                lines(at) = Key & "=" & Value
            Else
                Dim sec As Integer = lines.FindIndex(Function(l) l.Trim().Equals("[" & Section & "]", StringComparison.OrdinalIgnoreCase))
                If sec < 0 Then
                    lines.Add("[" & Section & "]")
                    lines.Add(Key & "=" & Value)
                Else
                    lines.Insert(sec + 1, Key & "=" & Value)
                End If
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FileName)))
            IO.File.WriteAllLines(FileName, lines)
            Return 1
        End Function

        Private Shared Function ReadLines(FileName As String) As List(Of String)
            If IO.File.Exists(FileName) Then Return New List(Of String)(IO.File.ReadAllLines(FileName))
            Return New List(Of String)
        End Function

        Private Shared Function FindKey(lines As List(Of String), Section As String, Key As String) As Integer
            Dim inSection As Boolean = False
            For n As Integer = 0 To lines.Count - 1
                Dim l As String = lines(n).Trim()
                If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                    inSection = l.Substring(1, l.Length - 2).Trim().Equals(Section, StringComparison.OrdinalIgnoreCase)
                ElseIf inSection AndAlso l.Contains("=") AndAlso l.Substring(0, l.IndexOf("="c)).Trim().Equals(Key, StringComparison.OrdinalIgnoreCase) Then
                    Return n
                End If
            Next
            Return -1
        End Function
    End Class
End Class
End Namespace
