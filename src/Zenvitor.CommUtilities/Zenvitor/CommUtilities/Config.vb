Imports System.IO

Namespace Zenvitor.CommUtilities
''' <summary>
''' Folders and settings shared by this library and the parts built on it (their own Config
''' classes inherit this one). Each folder is created when it is read.
''' </summary>
Public Class Config
    Private Shared Function EnsureDir(dir As String) As String
        If Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
        End If
        Return dir
    End Function

    ''' <summary>
    ''' The per-user folder of the running program, as CommUtilities.Native gives it.
    ''' </summary>
    Public Shared ReadOnly Property UserAppDataDir As String
        Get
            Return Native.Config.UserAppDataDir
        End Get
    End Property

    Public Shared ReadOnly Property UserAppDataPath As String
        Get
            Return Native.Config.UserAppDataPath
        End Get
    End Property

    Public Shared ReadOnly Property UserAppLogDir As String
        Get
            Return Native.Config.UserAppLogDir
        End Get
    End Property

    ''' <summary>
    ''' The machine-wide folder shared by all Zenvitor programs.
    ''' </summary>
    Public Shared ReadOnly Property UserCommProgramDataPath As String
        Get
            Return EnsureDir(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Zenvitor"))
        End Get
    End Property

    Public Shared ReadOnly Property CommUtilitiesLogFile As String
        Get
            Return Path.Combine(UserAppLogDir, "Zenvitor.CommUtilities.log")
        End Get
    End Property

    ''' <summary>
    ''' A named folder under the temporary folder, created when missing.
    ''' </summary>
    Public Shared Function GetTempDir(name As String) As String
        Return EnsureDir(Path.Combine(Path.GetTempPath(), "Zenvitor", name))
    End Function

    ''' <summary>
    ''' [Main] Language of Config.ini in the user folder, the setting the programs share.
    ''' </summary>
    Public Shared Function GetLang() As String
        Return Utils.INI.GetINI("Main", "Language", "English", Path.Combine(UserAppDataPath, "Config.ini"))
    End Function

    Public Shared Sub SetLang(language As String)
        Utils.INI.WriteINI("Main", "Language", language, Path.Combine(UserAppDataPath, "Config.ini"))
    End Sub
End Class
End Namespace
