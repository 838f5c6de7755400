Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The trial, activation and update-notice screens, shown as the host shows them. The account
''' stand-in answers "not logged in, not activated" and refuses every request.
''' </summary>
Public Class DialogTests
    Public Sub New()
        Lang.CurrentLanguageName = "English"
        CommInfo.AppInfo.AppType = ""
    End Sub

    Private Shared Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until As Date = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    <Fact>
    Public Sub TrialDialogTitleAndButtonsFollowAppearanceAndProductWhenNotLoggedIn()
        CommInfo.AppInfo.AppID = CommProduct.enumProductID.DataRecovery
        Using dlg As New frmPassportTrial(CommInfo.WindowInfo, Nothing, Nothing, enumPassportTrialWindowAppearance.Login____Evaluate_Order)
            dlg.Show()
            Assert.Equal("You have not logged in yet!", dlg.lblTitle.Text)
            Assert.Equal({"Log in && Sign up", "Evaluate", "Buy now"}, {dlg.btnLogin.Text, dlg.btnEvaluate.Text, dlg.btnOrder.Text})
            Assert.True(dlg.btnEvaluate.Visible)
            Assert.False(dlg.btnActivate.Visible)
            ' DataRecovery's default limit; its own benefit and the three common ones.
            Assert.Equal(1, dlg.panelLimits.Controls.Count)
            Assert.Equal(4, dlg.panelBenefits.Controls.Count)
        End Using
        Using dlg As New frmPassportTrial(CommInfo.WindowInfo, New List(Of String), Nothing, enumPassportTrialWindowAppearance.Activate____Order)
            dlg.Show()
            Assert.Equal("The product is not activated yet!", dlg.lblTitle.Text)
            Assert.Equal("Activate", dlg.btnLogin.Text)
            Assert.False(dlg.btnEvaluate.Visible)
        End Using
        CommInfo.AppInfo.AppID = CommProduct.enumProductID.VideoConverterStudio
        Using dlg As New frmPassportTrial(CommInfo.WindowInfo, New List(Of String) From {"Only 3 files"}, Nothing, enumPassportTrialWindowAppearance.Evaluate____Order)
            dlg.Show()
            Assert.Equal("You have not signed in yet!", dlg.lblTitle.Text)
            Assert.Equal("Evaluate", dlg.btnLogin.Text)
            Assert.Equal("Only 3 files", dlg.panelLimits.Controls(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ActivationCheckEndsInFailedWhenTheServiceDoesNotConfirm()
        Using form As New ActivationPrompts.ActivationForm()
            GetType(ActivationPrompts.ActivationForm).GetField("_CountdownMax", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, 2)
            form.Show()
            Assert.True(form.panelTips.Visible)
            ' Both buttons of the tips lie inside the dialog (its MinimumSize width at the least).
            Assert.True(form.panelTips.ClientRectangle.Contains(Drawing.Rectangle.Union(form.btnComplete.Bounds, form.btnRetry.Bounds)))
            form.btnComplete.PerformClick()
            Assert.True(form.panelCheck.Visible)
            Assert.False(form.panelTips.Visible)
            Assert.True(WaitFor(Function() form.panelResultFailed.Visible, 10))
            Assert.False(form.panelResultSuccess.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateNoticePointsAtTheProductsWebsiteFromTheCatalogue()
        CommInfo.AppInfo.AppID = CommProduct.enumProductID.DataRecovery
        CommInfo.AppInfo.LocalizedName = "Data Recovery"
        Using form As New UpdateNotice.UpdateNoticeForm(CommInfo.WindowInfo)
            CType(form, Form).Show()
            Assert.Equal("The update could not be installed." & vbCrLf & "Please visit https://www.zenvitor.com/data-recovery/ to download the latest version of Data Recovery.", form.lblContent.Text)
        End Using
    End Sub

    ''' <summary>
    ''' Runs close once the modal loop of the dialog shown next runs.
    ''' </summary>
    Private Shared Sub CloseLater(close As Action)
        Dim timer As New Timer() With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   close()
                               End Sub
        timer.Start()
    End Sub

    <Fact>
    Public Sub ClosingTheCheckingDialogByTheCloseBoxCancelsTheCheckAndClosingItFromCodeDoesNot()
        ' Form.Close is what the title bar's close box and Alt+F4 do.
        CloseLater(Sub() Application.OpenForms.OfType(Of UpdateChecking.UpdateCheckForm)().Single().Close())
        UpdateChecking.UpdateCheckForm.ShowUpdateCheck()
        Assert.True(UpdateChecking.UpdateCheckForm.IsCancelRequested())
        CloseLater(Sub() UpdateChecking.UpdateCheckForm.CloseCheckingForm())
        UpdateChecking.UpdateCheckForm.ShowUpdateCheck()
        Assert.False(UpdateChecking.UpdateCheckForm.IsCancelRequested())

        CloseLater(Sub() Application.OpenForms.OfType(Of PrivateUpdater.frmChecking)().Single().Close())
        PrivateUpdater.frmChecking.ShowWindow()
        Assert.True(PrivateUpdater.frmChecking.Canceled)
    End Sub
End Class
