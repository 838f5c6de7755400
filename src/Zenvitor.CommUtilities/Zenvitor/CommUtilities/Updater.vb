Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Zenvitor.CommUtilities.PrivateUpdater
Imports Zenvitor.CommUtilities.Services.Http

Namespace Zenvitor.CommUtilities
''' <summary>
''' Asks the product services for the latest release of the running product and installs it.
''' The dialogs follow the settings below.
''' </summary>
Public Class Updater
    Public Shared Property OwnerWindow As Form = Nothing
    Public Shared Property Icon As Icon = Nothing
    Public Shared Property TopMost As Boolean = False
    Public Shared Property ModalWindow As Boolean = True

    ''' <summary>
    ''' Shows the checking dialog while the services are asked, then the "latest version" message,
    ''' or offers the newer release and installs it; a failure shows the update notice.
    ''' </summary>
    Public Shared Sub Check()
        Dim info As UpdateInfo = Nothing
        Dim worker As New Thread(Sub() info = GetUpdateInfo()) With {.IsBackground = True}
        Dim timer As New Windows.Forms.Timer() With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   If worker.IsAlive Then Return
                                   timer.Stop()
                                   UpdateChecking.UpdateCheckForm.CloseCheckingForm()
                                   If Not UpdateChecking.UpdateCheckForm.IsCancelRequested() Then ShowResult(info)
                               End Sub
        worker.Start()
        timer.Start()
        UpdateChecking.UpdateCheckForm.ShowUpdateCheck()
    End Sub

    Private Shared Sub ShowResult(info As UpdateInfo)
        If info Is Nothing Then
            UpdateNotice.UpdateNoticeForm.Show(New UpdateModel.UpdateInfo())
        ElseIf Not IsNewer(info) Then
            frmMessagebox.ShowWindow(info)
        ElseIf MsgBox(String.Format(PrivateLang.GetLang("new_version"), info.AppLocalizedName, Utils.GetVer(info.AvalibleVersion)) & vbCrLf & info.Changelog,
                      MsgBoxStyle.Question Or MsgBoxStyle.YesNo, PrivateLang.GetLang("software_update")) = MsgBoxResult.Yes Then
            If Not Install(info) Then
                UpdateNotice.UpdateNoticeForm.Show(New UpdateModel.UpdateInfo() With {.DownloadURL = info.DownloadURL, .MD5 = info.MD5, .AvalibleVersion = info.AvalibleVersion})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Whether the release is newer than the installed program, by number in each part (1.10 is
    ''' newer than 1.9).
    ''' </summary>
    Friend Shared Function IsNewer(info As UpdateInfo) As Boolean
        Return info.AvalibleVersion IsNot Nothing AndAlso info.InstalledVersion IsNot Nothing AndAlso info.AvalibleVersion > info.InstalledVersion
    End Function

    ''' <summary>
    ''' The latest release of the product; AvalibleVersion stays Nothing when there is none.
    ''' Nothing when the services cannot be asked.
    ''' </summary>
    Friend Shared Function GetUpdateInfo() As UpdateInfo
        Try
            Dim installed As Version = If(Reflection.Assembly.GetEntryAssembly(), GetType(Updater).Assembly).GetName().Version
            Dim url As String = String.Format("{0}update?app_id={1}&version={2}", Native.Config.ServiceUrl, CInt(CommInfo.AppInfo.AppID), installed)
            Using result As HttpResult = HttpHelper.Get(url).Result
                If result.Status <> Net.HttpStatusCode.OK Then
                    Logger.e("Update check: " & result.StatusCode & " " & If(result.Exception Is Nothing, "", result.Exception.Message))
                    Return Nothing
                End If
                Dim info As New UpdateInfo() With {
                    .AppLocalizedName = CommInfo.AppInfo.LocalizedName,
                    .DisplayLanguageName = Lang.CurrentLanguageName,
                    .InstalledVersion = installed}
                Dim release As JObject = TryCast(JObject.Parse(result.Html)("data"), JObject)
                If release IsNot Nothing Then
                    info.AvalibleVersion = New Version(CStr(release("version")))
                    info.DownloadURL = CStr(Utils.GetJsonValueFromKey(release, "url", ""))
                    info.MD5 = CStr(Utils.GetJsonValueFromKey(release, "md5", ""))
                    info.Changelog = CStr(Utils.GetJsonValueFromKey(release, "changelog", ""))
                End If
                Return info
            End Using
        Catch ex As Exception
            Logger.e(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Downloads the release, checks its MD5 and starts its installer. False when that fails.
    ''' </summary>
    Friend Shared Function Install(info As UpdateInfo) As Boolean
        Try
            info.ExecutablePath = Path.Combine(Path.GetTempPath(), Path.GetFileName(New Uri(info.DownloadURL).LocalPath))
            ' Run off the caller's thread: Download resumes on its context, which waiting would block.
            Using stream As Stream = Task.Run(Function() HttpHelper.Download(info.DownloadURL)).Result
                HttpHelper.ReadAllAsFile(stream, -1, info.ExecutablePath)
            End Using
            If Services.Helper.Utils.ComputeFileMD5(info.ExecutablePath) <> info.MD5.ToLower() Then
                Logger.e("Update download does not match its MD5: " & info.DownloadURL)
                Return False
            End If
            Process.Start(info.ExecutablePath)
            Return True
        Catch ex As Exception
            Logger.e(ex)
            Return False
        End Try
    End Function
End Class

''' <summary>
''' The texts of the private updater's dialogs.
''' </summary>
Friend Class PrivateLang
    Public Shared Function GetLang(key As String) As String
        Return Lang.GetComm(key)
    End Function
End Class
End Namespace
