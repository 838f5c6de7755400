' Describes an installed product by joining an install directory and an executable name into a
' full path, from which the version and modification time are read through Utils on every access.
' The executable name comes from the full_name setter, which keeps only the file name and appends
' ".exe". If install_dir is set while no executable name exists, the name is taken from the
' directory's last folder instead. A later full_name set replaces that folder-derived name.
Imports System.IO
Imports Zenvitor.CommUtilities

Namespace Installer
Friend Class InstalledProduct
    Implements Interfaces.IInstalledProduct
    Private m_guid As String
    Private m_execName As String
    Private m_installDir As String
    Private m_displayName As String
    Private m_name As String
    Public ReadOnly Property guid As String Implements Interfaces.IInstalledProduct.guid
        Get
            ' Lower-cased on each read, so callers see one casing whatever was stored.
            Return m_guid.ToLower
        End Get
    End Property
    Public ReadOnly Property version As String Implements Interfaces.IInstalledProduct.version
        Get
            ' Read from the file on every call; when the directory or executable name is missing,
            ' an empty path is passed.
            Return Utils.GetFileVersion(full_name)
        End Get
    End Property
    Public ReadOnly Property exec_name As String Implements Interfaces.IInstalledProduct.exec_name
        Get
            Return m_execName
        End Get
    End Property
    Friend Property install_dir As String
        Get
            Return m_installDir
        End Get
        Set(value As String)
            m_installDir = value
            If Not String.IsNullOrEmpty(m_installDir) Then
                If String.IsNullOrEmpty(m_execName) Then
                    ' The trailing separator makes DirectoryInfo.Name return the last folder, e.g.
                    ' "C:\Apps\Tool" becomes "C:\Apps\Tool\" and yields "Tool"; the stored
                    ' directory keeps that separator.
                    If Not m_installDir.EndsWith(Path.DirectorySeparatorChar.ToString) Then
                        m_installDir += Path.DirectorySeparatorChar.ToString
                    End If
                    m_execName = New DirectoryInfo(m_installDir).Name
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property install_time As String Implements Interfaces.IInstalledProduct.install_time
        Get
            Return Utils.GetFileModifyDate(full_name)
        End Get
    End Property
    Friend Property display_name As String
        Get
            Return m_displayName
        End Get
        Set(value As String)
            ' Removes every " Ultimate" occurrence, so "Tool Ultimate 2" becomes "Tool 2".
            m_displayName = value.Replace(" Ultimate", "").Trim
        End Set
    End Property
    Public Property full_name As String Implements Interfaces.IInstalledProduct.full_name
        Get
            If Not String.IsNullOrEmpty(install_dir) AndAlso Not String.IsNullOrEmpty(m_execName) Then
                Return Path.Combine(install_dir, m_execName)
            End If
            Return String.Empty
        End Get
        Friend Set(value As String)
            ' Only the file part is kept, e.g. "C:\x\app" gives "app.exe"; the getter rebuilds the
            ' full path from install_dir.
            m_execName = Path.GetFileName(value)
            If Not String.IsNullOrEmpty(m_execName) Then
                m_execName &= ".exe"
            End If
        End Set
    End Property
    Public Property name As String Implements Interfaces.IInstalledProduct.name
        Get
            Return m_name
        End Get
        Set(value As String)
            m_name = value
        End Set
    End Property
    Public Overrides Function ToString() As String
        ' Each call re-reads the version and time from disk.
        Return String.Format("guid:{0}, version:{1}, install_time:{2}, full_name:{3}", "", version, install_time, full_name)
    End Function
End Class
End Namespace
