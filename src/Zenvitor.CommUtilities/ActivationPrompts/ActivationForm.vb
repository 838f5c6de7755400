' Builds an activation dialog with four panels (tips, checking, success, failure), and ChangeView
' shows only the panels whose Tag matches the requested state. The constructor lays out every
' panel once, sizing the form from its labels and buttons. It also subscribes to the passport's
' activation-status event. Pressing complete or failed-retry starts a one-second countdown that
' periodically asks the passport to refresh. The status event switches to success and stops the
' countdown, while the countdown running out switches to failure.
Imports Zenvitor.CommUtilities

Namespace ActivationPrompts
Friend Class ActivationForm

    ''' <summary>
    ''' Back colour for the retry, close and failure-retry buttons. CheckSucceedGradientColorFrom
    ''' backs the complete and contact-us buttons, and btnBorderColor serves as both border and
    ''' pressed colour.
    ''' </summary>
    Private CheckingGradientColorFrom As Color = Color.FromArgb(86, 138, 247)
    Private CheckSucceedGradientColorFrom As Color = Color.FromArgb(0, 188, 3)
    Private btnBorderColor As Color = Color.FromArgb(170, 170, 170)
    ''' <summary>
    ''' _CountdownMax is the number of one-second ticks before the check gives up. _countdownNum
    ''' counts elapsed ticks and is reset by every StartCheckingTimer call, so the label shows
    ''' _CountdownMax minus it.
    ''' </summary>
    Private _CountdownMax As Integer = 60
    Private _countdownNum As Integer = 0

#Region "Constructor"
    ''' <summary>
    ''' Layout errors are reported rather than thrown, and the passport subscription sits after the
    ''' Try so the status handler is attached even when layout fails.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        DpiHelper.SetDpiAware()

        panelTest.Visible = False

        Try
            '设置属性
            Me.Icon = CommInfo.WindowInfo.Icon
            Me.Text = CommInfo.AppInfo.LocalizedName
            Me.Font = Fonts.Font14
            Me.MinimumSize = DpiHelper.GetScaledSize(550, 270)

            '设置国际化
            SetLanguage()
            lblTitle.Text = Lang.GetComm("")
            lblMessageBefore.Text = Lang.GetComm("")
            lblMessageAfter.Text = Lang.GetComm("")
            btnComplete.Text = Lang.GetComm("")
            btnRetry.Text = Lang.GetComm("")
            btnFailedRetry.Text = Lang.GetComm("")
            btnClose.Text = Lang.GetComm("Close")
            lblChecking.Text = Lang.GetComm("")
            lblCongratulations.Text = Lang.GetComm("")
            lblFailed.Text = Lang.GetComm("")
            btnFailedContactUs.Text = Lang.GetComm("")

            lblTitle.Font = Fonts.Font14Bold
            lblMessageBefore.Font = Fonts.Font14
            lblMessageAfter.Font = Fonts.Font14

            lblTitle.ForeColor = Color.FromArgb(245, 103, 88)

            'panelTips
            lblTitle.Top = DpiHelper.GetScaledValue(40, DpiHelper.ScaleXY.X)
            lblMessageBefore.Top = lblTitle.Bottom + DpiHelper.GetScaledValue(20, DpiHelper.ScaleXY.X)
            lblMessageAfter.Top = lblMessageBefore.Bottom + DpiHelper.GetScaledValue(20, DpiHelper.ScaleXY.X)
            Dim rows = New Label() {lblTitle, lblMessageBefore, lblMessageAfter}
            ' The widest label decides the form width: with label widths 300, 420 and 380 at scale
            ' 1, the form becomes 420 + 80 = 500, then the next lines raise it to the minimum of
            ' 550.
            Dim titleWidth = 0
            For Each label As Label In rows
                If label.Width > titleWidth Then
                    titleWidth = label.Width
                End If
            Next
            Me.Width = titleWidth + DpiHelper.GetScaledValue(80, DpiHelper.ScaleXY.X)
            ' Line written here for Mono, whose Form does not hold its MinimumSize against a smaller Width as .NET does.
            Me.Width = Math.Max(Me.Width, Me.MinimumSize.Width)
            ' Centring reads the final Me.Width, so these calls must come after the width has
            ' settled above.
            AdjustHorizontalCenter(lblTitle)
            AdjustHorizontalCenter(lblMessageBefore)
            AdjustHorizontalCenter(lblMessageAfter)
            AdjustVericalAlign(btnComplete, btnRetry, lblMessageAfter)
            ' The form height comes from the tips panel's button row, and the other three panels
            ' take a third of it for their labels, so it must be set before them.
            Me.Height = btnComplete.Bottom + DpiHelper.GetScaledValue(60, DpiHelper.ScaleXY.X)

            'buttons
            GradientButton(btnRetry, Color.White, CheckingGradientColorFrom)
            GradientButton(btnComplete, Color.White, CheckSucceedGradientColorFrom)

            'checking
            lblChecking.Height = Me.Height / 3
            xloading.Top = lblChecking.Bottom + 20
            xloading.Left = (Me.Width - xloading.Width) / 2
            xloading.Active = True
            ' Shows the full count before any tick. The countdown label is centred over the
            ' loading indicator, so it is repositioned whenever its text changes.
            lblCountdown.Text = _CountdownMax
            lblCountdown.Font = Fonts.Font11
            lblCountdown.ForeColor = Color.DarkGray
            AdjustLblCountdownLocation()

            'succedd
            lblCongratulations.Height = Me.Height / 3
            GradientButton(btnClose, Color.White, CheckingGradientColorFrom)
            AdjustVericalAlign(btnClose, Nothing, lblCongratulations)

            'failed
            lblFailed.Height = Me.Height / 3
            GradientButton(btnFailedRetry, Color.White, CheckingGradientColorFrom)
            GradientButton(btnFailedContactUs, Color.White, CheckSucceedGradientColorFrom)
            AdjustVericalAlign(btnFailedRetry, btnFailedContactUs, lblFailed)
        Catch ex As Exception
            ErrorReporter.Instance.Report(ex)
        End Try

        AddHandler Passport.Passport.Instance.OnPassportActivatedStatusChanged, AddressOf Instance_OnPassportActivatedStatusChanged
    End Sub

    ''' <summary>
    ''' Acts only when activated and not expired; otherwise the countdown keeps running toward the
    ''' failure view. Stopping the timer keeps a later tick from replacing the success view.
    ''' </summary>
    Private Sub Instance_OnPassportActivatedStatusChanged(sender As Passport.Passport, e As EventArgs)
        If sender.IsActivated AndAlso Not sender.IsExpired Then
            If _checkingTimer IsNot Nothing Then
                _checkingTimer.Stop()
            End If
            ChangeView(ActivationState.Succeed)
        End If
    End Sub
#End Region

    Private _checkingTimer As Timer = Nothing
    ''' <summary>
    ''' Each call stops any running timer and builds a new one with a reset tick count, so two
    ''' timers never advance _countdownNum together.
    ''' </summary>
    Private Sub StartCheckingTimer()
        Try
            _countdownNum = 0
            lblCountdown.Text = _CountdownMax

            If _checkingTimer IsNot Nothing Then
                _checkingTimer.Stop()
            End If
            _checkingTimer = New Timer
            _checkingTimer.Interval = 1000

            ' refreshInterval is a local captured by the Tick lambda, so each new timer starts its
            ' own refresh count at zero.
            Dim refreshInterval = 0
            AddHandler _checkingTimer.Tick, Sub()
                                                refreshInterval += 1
                                                _countdownNum += 1
                                                lblCountdown.Text = _CountdownMax - _countdownNum
                                                AdjustLblCountdownLocation()

                                                ' Refresh fires once the count passes 5, on ticks 6,
                                                ' 12, 18 and so on. With a maximum of 60, that gives
                                                ' ten refreshes before the countdown ends.
                                                If refreshInterval > 5 Then
                                                    refreshInterval = 0
                                                    Passport.Passport.Instance.RefreshPassportInfo()
                                                End If

                                                ' At tick 60 the label reads 0, the timer stops and
                                                ' the failure view appears, unless a success event
                                                ' stopped the timer first.
                                                If _countdownNum >= _CountdownMax Then
                                                    _checkingTimer.Stop()
                                                    ChangeView(ActivationState.Failed)
                                                End If
                                            End Sub
            _checkingTimer.Start()
        Catch ex As Exception
            ErrorReporter.Instance.Report(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invoke runs the switch on the thread that owns the form, whether the call comes from the
    ''' timer or from the passport event. Every panel is docked to fill the form, and Tag is
    ''' compared late-bound against which.
    ''' </summary>
    Private Sub ChangeView(which As String)
        Try
            Dim panels = New Panel() {panelTips, panelCheck, panelResultSuccess, panelResultFailed}
            Invoke(Sub()
                       For Each panel As Panel In panels
                           If panel.Dock <> DockStyle.Fill Then
                               panel.Dock = DockStyle.Fill
                           End If
                           If panel.Tag = which Then
                               panel.Visible = True
                           Else
                               panel.Visible = False
                           End If
                       Next
                   End Sub)
        Catch ex As Exception
            ErrorReporter.Instance.Report(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives a button a flat look with a one-pixel grey border, and pressing it shows the border
    ''' colour as background.
    ''' </summary>
    Private Sub GradientButton(btn As Button, foreColor As Color, backColor As Color)
        btn.BackColor = backColor
        btn.ForeColor = foreColor
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = btnBorderColor
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseDownBackColor = btnBorderColor
    End Sub
#Region "Language & Location"
    ''' <summary>
    ''' Makes the five action buttons bold, then gives them one common width, the widest plus 20
    ''' scaled pixels, and 5 scaled pixels more height. Widths 100, 130 and 120 at scale 1 all
    ''' become 150.
    ''' </summary>
    Private Sub SetLanguage()
        Dim btns = New Button() {btnComplete, btnRetry, btnClose, btnFailedContactUs, btnFailedRetry}

        'max width
        Dim maxWidth = 0
        For Each button As Button In btns
            button.Font = Fonts.Font14Bold  '统一大小，统一为粗体
            If button.Width > maxWidth Then
                maxWidth = button.Width
            End If
        Next
        maxWidth += DpiHelper.GetScaledValue(20, DpiHelper.ScaleXY.X)

        For Each button As Button In btns
            button.Width = maxWidth
            button.Height += DpiHelper.GetScaledValue(5, DpiHelper.ScaleXY.X)
        Next
    End Sub

    Private Sub AdjustLblCountdownLocation()
        ' Each offset is half the size difference, centring the countdown label on the loading
        ' indicator.
        lblCountdown.Left = xloading.Left + (xloading.Width - lblCountdown.Width) / 2
        lblCountdown.Top = xloading.Top + (xloading.Height - lblCountdown.Height) / 2
    End Sub

    '水平居中
    Private Sub AdjustHorizontalCenter(control As Control)
        control.Left = (Me.Width - control.Width) / 2
    End Sub
    '垂直排列
    Private Sub AdjustVericalAlign(mainControl As Control, assistantControl As Control, formerControl As Control)
        ' With a partner at width 600, scale 1 and two 150-wide buttons, the main button starts at
        ' (600-150-150)/2-20 = 130 and the partner at 280+20 = 300. Without a partner, the main
        ' button is centred.
        mainControl.Top = formerControl.Bottom + DpiHelper.GetScaledValue(60, DpiHelper.ScaleXY.X)
        If assistantControl IsNot Nothing Then
            assistantControl.Top = mainControl.Top
            mainControl.Left = (Me.Width - mainControl.Width - assistantControl.Width) / 2 - DpiHelper.GetScaledValue(20, DpiHelper.ScaleXY.X)
            assistantControl.Left = mainControl.Right + DpiHelper.GetScaledValue(20, DpiHelper.ScaleXY.X)
        Else
            AdjustHorizontalCenter(mainControl)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Starts on the tips view and centres the form over CommInfo.WindowInfo.Rectangle. A rectangle
    ''' at left 100 and width 1000 with a 550-wide form gives left 325.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ChangeView(ActivationState.Tips)
        Me.Left = CommInfo.WindowInfo.Rectangle.Left + (CommInfo.WindowInfo.Rectangle.Width - Me.Width) / 2
        Me.Top = CommInfo.WindowInfo.Rectangle.Top + (CommInfo.WindowInfo.Rectangle.Height - Me.Height) / 2
    End Sub

#Region "Test"

    ''' <summary>
    ''' Shared by the four switch buttons in panelTest, which the constructor hides. Each button's
    ''' Tag names the view to show.
    ''' </summary>
    Private Sub btnSwitch_Click(sender As Object, e As EventArgs) Handles btnSwitchTips.Click, btnSwitchChecking.Click, btnSwitchSuccess.Click, btnSwitchFailed.Click
        ChangeView(sender.Tag)
    End Sub

    Private Sub btnRetry_Click(sender As Object, e As EventArgs) Handles btnRetry.Click
        Utils.OpenFile(CommInfo.UrlInfo.Renew)
    End Sub

    Private Sub btnComplete_Click(sender As Object, e As EventArgs) Handles btnComplete.Click
        StartCheckingTimer()
        ChangeView(ActivationState.Check)
    End Sub
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnFailedRetry_Click(sender As Object, e As EventArgs) Handles btnFailedRetry.Click
        ' Restarts a full countdown from the failure view, since StartCheckingTimer resets the
        ' tick count.
        StartCheckingTimer()
        ChangeView(ActivationState.Check)
    End Sub

    Private Sub btnFailedContactUs_Click(sender As Object, e As EventArgs) Handles btnFailedContactUs.Click
        Utils.OpenFile(CommInfo.UrlInfo.Support)
    End Sub
#End Region


End Class
End Namespace
