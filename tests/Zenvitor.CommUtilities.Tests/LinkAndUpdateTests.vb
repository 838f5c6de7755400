Imports Newtonsoft.Json.Linq
Imports Zenvitor.CommUtilities.Services.Http

''' <summary>
''' The update check against the local stand-in server.
''' </summary>
Public Class LinkAndUpdateTests
    Private Shared ReadOnly Server As CloudApiServer.CloudApiServer = CloudApiServer.CloudApiServer.Shared

    Private Shared Sub Publish(version As String, content As Byte())
        Dim release As New JObject From {{"app_id", "2"}, {"version", version}, {"changelog", "Faster"}, {"file_name", "setup.exe"}, {"content", Convert.ToBase64String(content)}}
        Using result = HttpHelper.JsonPost(Server.BaseAddress & "update/releases", release.ToString()).Result
            Assert.Equal(200, result.StatusCode)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateIsOfferedOnlyForANewerReleaseAndItsDownloadIsChecked()
        CommInfo.AppInfo.AppID = CommProduct.enumProductID.HeicConverter
        Dim none = Updater.GetUpdateInfo()
        Assert.Null(none.AvalibleVersion)
        Assert.False(Updater.IsNewer(none))

        Dim installed As Version = none.InstalledVersion
        Publish(installed.ToString(), {1})
        Assert.False(Updater.IsNewer(Updater.GetUpdateInfo()))

        ' 9 → 10 in the minor part: newer by number, though "10" sorts before "9" as text.
        Dim newer As New Version(installed.Major + 1, 10)
        Publish(New Version(installed.Major + 1, 9).ToString(), {2})
        Publish(newer.ToString(), {3, 4})
        Dim offered = Updater.GetUpdateInfo()
        Assert.Equal(newer, offered.AvalibleVersion)
        Assert.True(Updater.IsNewer(offered))
        Assert.Equal("Faster", offered.Changelog)

        ' A download that does not match its MD5 is not installed.
        offered.MD5 = "00000000000000000000000000000000"
        Assert.False(Updater.Install(offered))
        Assert.Equal({CByte(3), CByte(4)}, IO.File.ReadAllBytes(offered.ExecutablePath))
    End Sub
End Class
