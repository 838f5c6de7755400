Imports Newtonsoft.Json.Linq
Imports Zenvitor.CommUtilities.Services.Http

''' <summary>
''' Does what a host program does for Zenvitor.CommUtilities, then shows one of its jobs:
'''   trial      the trial dialog (Evaluate closes it, Log in goes to the account service)
'''   activate   the trial dialog offering activation; Activate opens the activation prompt,
'''              whose check the account service never confirms, so it ends in Failed
'''   update     the update check: first with no release ("latest version" message), then, once
'''              a newer release is published to the update service, with the update offered
''' Without ZENVITOR_SERVER set, the local stand-in server is started in this process.
''' </summary>
Module Program
    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable(HttpHelper.ServerVariable)) Then
            Console.WriteLine("Stand-in server: " & CloudApiServer.CloudApiServer.Shared.BaseAddress)
        End If

        ' The host's part: what the product is, its links and its window.
        CommInfo.AppInfo.AppID = CommProduct.enumProductID.DataRecovery
        CommInfo.AppInfo.LocalizedName = "Data Recovery"
        CommInfo.UrlInfo.Order = "https://www.zenvitor.com/data-recovery/buy/"
        CommInfo.UrlInfo.Renew = "https://www.zenvitor.com/data-recovery/renew/"
        CommInfo.UrlInfo.Support = "https://www.zenvitor.com/support/"
        CommInfo.WindowInfo.Icon = Drawing.SystemIcons.Application

        Select Case If(args.Length > 0, args(0), "trial")
            Case "trial"
                Passport.Passport.Instance.DisplayPassportTrial(Nothing, Nothing, enumPassportTrialWindowAppearance.Login____Evaluate_Order, False)
            Case "activate"
                Passport.Passport.Instance.DisplayPassportTrial(Nothing, Nothing, enumPassportTrialWindowAppearance.Activate____Order, False)
            Case "update"
                Console.WriteLine("Checking, no release published")
                Updater.Check()
                Dim installed As Version = Reflection.Assembly.GetEntryAssembly().GetName().Version
                Publish(New Version(installed.Major, installed.Minor + 1).ToString())
                Console.WriteLine("Checking, a newer release published")
                Updater.Check()
        End Select
        Console.WriteLine("Done")
    End Sub

    ''' <summary>
    ''' Stands for the release build: publishes a release of the product to the update service.
    ''' </summary>
    Private Sub Publish(version As String)
        Dim release As New JObject From {{"app_id", CInt(CommInfo.AppInfo.AppID).ToString()}, {"version", version},
            {"changelog", "Recovers more file types."}, {"file_name", "DataRecoverySetup.exe"}, {"content", Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("installer"))}}
        Dim server As String = Environment.GetEnvironmentVariable(HttpHelper.ServerVariable).TrimEnd("/"c)
        HttpHelper.JsonPost(server & "/update/releases", release.ToString()).Result.Dispose()
    End Sub
End Module
