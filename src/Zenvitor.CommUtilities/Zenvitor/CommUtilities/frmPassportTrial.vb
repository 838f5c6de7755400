' Shows a modal dialog telling the user that they are not logged in, not activated or that their
' licence has expired. It lists limits and benefits and offers login, activate, evaluate, order or
' renew buttons. The constructor picks captions and styles from the requested appearance, the
' login state in Passport.Passport.Instance and the product ID. It then lays out every control by
' hand with DpiHelper scaling. OnPaint draws a separator and the logo into the rectangle the
' constructor computed. All buttons share one click handler that acts on the button's caption, so
' the captions set during construction decide what each button does.
Imports Zenvitor.CommUtilities.Unlimited

Namespace Zenvitor.CommUtilities
Partial Friend Class frmPassportTrial
    Inherits XWindowInfoForm

    ''' <summary>
    ''' Visual styles for SetButtonAppearance. A style picks colours and whether the button becomes
    ''' the form's AcceptButton or CancelButton; it does not decide what a click does.
    ''' </summary>
    Private Enum enumButtonStyle
        Login
        Order
        Evaluate
        Activate
    End Enum

    ''' <summary>
    ''' ShowDialog blocks, so m_Window refers to the form only while the dialog is open, and is
    ''' disposed and cleared after it closes. Any exception that escapes, for example from the base
    ''' constructor, is logged and the call returns normally.
    ''' </summary>
    Public Shared Sub ShowWindow(ByVal Limits As List(Of String), ByVal Benefits As List(Of String), ByVal Appearance As CommUtilities.enumPassportTrialWindowAppearance, ByVal Topmost As Boolean)
        Try
            ' Limits and Benefits may be Nothing; UpdateBenefitsAndLimits then builds default
            ' lists.
            m_Window = New frmPassportTrial(CommInfo.WindowInfo, Limits, Benefits, Appearance)
            m_Window.TopMost = Topmost
            m_Window.ShowDialog()
            m_Window.Dispose()
            m_Window = Nothing
        Catch ex As Exception
            Logger.e(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared reference to the open dialog, set and cleared only by ShowWindow.
    ''' </summary>
    Private Shared m_Window As frmPassportTrial = Nothing

    ''' <summary>
    ''' Login style makes the button AcceptButton and Evaluate style makes it CancelButton, so among
    ''' buttons given the same style, the last one styled keeps that role. Order and Activate styles
    ''' leave both form defaults alone. Because HandleButtonClick matches on Text, the title passed
    ''' here also decides the button's behaviour.
    ''' </summary>
    Private Sub SetButtonAppearance(ByVal button As Button, ByVal title As String, ByVal style As enumButtonStyle)

        button.Text = title

        '改变按钮属性
        Select Case style
            Case enumButtonStyle.Login
                button.BackColor = m_blue_color
                button.ForeColor = Color.White
                AcceptButton = button
            Case enumButtonStyle.Evaluate
                button.BackColor = m_gray_color
                button.ForeColor = Color.White
                button.FlatStyle = FlatStyle.Flat
                button.FlatAppearance.BorderColor = m_gray_color
                button.FlatAppearance.BorderSize = 1
                button.FlatAppearance.MouseDownBackColor = m_gray_color
                CancelButton = button
            Case enumButtonStyle.Order
                button.BackColor = m_green_color
                button.ForeColor = Color.White
            Case enumButtonStyle.Activate
                button.BackColor = Color.White
                button.ForeColor = m_blue_color
                button.FlatStyle = FlatStyle.Flat
                button.FlatAppearance.BorderColor = m_blue_color
                button.FlatAppearance.BorderSize = 1
                button.FlatAppearance.MouseDownBackColor = Color.White
        End Select
    End Sub

    ''' <summary>
    ''' If the caller passed Nothing for limits, the new list gets one entry only for DataRecovery
    ''' and stays empty for other products. The benefit list passed in is the same List object, so
    ''' the additions below change the caller's list in place. The three common benefits are
    ''' appended only if their text is not already present. For example, a caller list holding the
    ''' Benefits2 text ends as Benefits2, Benefits1, Benefits3. After this call neither m_benefits
    ''' nor m_limits is Nothing.
    ''' </summary>
    Private Sub UpdateBenefitsAndLimits()
        '处理Limit/Benefits信息
        If m_limits Is Nothing Then
            m_limits = New List(Of String)

            Select Case CommInfo.AppInfo.AppID
                Case CommProduct.enumProductID.DataRecovery
                    m_limits.Add(Lang.GetComm("PassportNotLoginLimit1"))
            End Select
        End If

        If m_benefits Is Nothing Then
            m_benefits = New List(Of String)
        End If

        Select Case CommInfo.AppInfo.AppID
            Case CommProduct.enumProductID.DataRecovery
                m_benefits.Add(Lang.GetComm("PassportLoginBenefit1"))
        End Select

        Dim commLst = New List(Of String)
        commLst.Add(Lang.GetComm("Benefits1"))
        commLst.Add(Lang.GetComm("Benefits2"))
        commLst.Add(Lang.GetComm("Benefits3"))

        For Each s As String In commLst
            If m_benefits.Contains(s) = False Then
                m_benefits.Add(s)
            End If
        Next
    End Sub

    Private m_limits As List(Of String) = Nothing
    Private m_benefits As List(Of String) = Nothing

    ''' <summary>
    ''' Margin in unscaled pixels, used for the logo's x position, the left edge of the limit and
    ''' benefit blocks, and the right margin in the width calculation.
    ''' </summary>
    Private contentPadding = 116
    ''' <summary>
    ''' Set in the constructor and drawn in OnPaint; it also anchors lblTitle and lblLimitTitle
    ''' vertically.
    ''' </summary>
    Private m_app_logo_rect As Rectangle = Rectangle.Empty
    Private m_app_logo_size As Size = New Size(96, 96)

    Private m_blue_color As Color = Color.FromArgb(86, 138, 247)
    Private m_green_color As Color = Color.FromArgb(0, 188, 3)
    Private m_gray_color As Color = Color.FromArgb(170, 170, 170)

    Private m_minimum_window_size As New Size(722, 600)
    ''' <summary>
    ''' Replaced in the constructor by the caller's value, or by Evaluate____Order when
    ''' LaunchedByUnlimited.
    ''' </summary>
    Private m_appearance As enumPassportTrialWindowAppearance = enumPassportTrialWindowAppearance.Login____Evaluate_Order
    ''' <summary>
    ''' True when the resolved appearance starts with Activate; it switches titles to activation
    ''' wording instead of login or licence wording.
    ''' </summary>
    Private m_only_activate As Boolean = False

    ''' <summary>
    ''' Steps run in order: resolve the appearance, hook handlers, set fonts, fill the lists, set
    ''' texts and buttons, then lay out. Layout reads sizes that depend on fonts and captions, so it
    ''' must come last. Exceptions after InitializeComponent are swallowed, and the form then shows
    ''' whatever state had been reached.
    ''' </summary>
    Public Sub New(ByVal WindowInfo As CommWindowInfo, ByVal Limits As List(Of String), ByVal Benefits As List(Of String), ByVal Appearance As enumPassportTrialWindowAppearance)
        ' 此调用是设计器所必需的。
        MyBase.New(WindowInfo)
        InitializeComponent()

        MinimumSize = DpiHelper.GetScaledSize(m_minimum_window_size)

        m_appearance = Appearance
        ' Evaluate____Order is not an Activate value, so m_only_activate stays False in this case.
        If LaunchedByUnlimited Then
            m_appearance = enumPassportTrialWindowAppearance.Evaluate____Order
        End If

        If m_appearance = enumPassportTrialWindowAppearance.Activate____Evaluate_Order OrElse m_appearance = enumPassportTrialWindowAppearance.Activate____Order Then
            m_only_activate = True
        End If

        ' One shared handler for all four buttons; it tells them apart by caption, not by control.
        AddHandler btnLogin.Click, AddressOf HandleButtonClick
        AddHandler btnEvaluate.Click, AddressOf HandleButtonClick
        AddHandler btnOrder.Click, AddressOf HandleButtonClick
        AddHandler btnActivate.Click, AddressOf HandleButtonClick

        Try
            ' Fonts are set before any caption is assigned, because the button autosizing and
            ' label sizes read during layout depend on them.
            Me.Font = Fonts.Font14
            lblTitle.Font = Fonts.Font22Bold
            lblBenefitsTitle.Font = Fonts.Font14Bold
            lblLimitTitle.Font = Fonts.Font14Bold

            Dim buttons As Button() = {btnLogin, btnActivate, btnEvaluate, btnOrder}
            For Each button As Button In buttons
                button.Font = Fonts.Font14Bold
            Next

            Text = CommInfo.AppInfo.LocalizedName

            m_limits = Limits
            m_benefits = Benefits

            UpdateBenefitsAndLimits()

            '处理四种按钮及描述
            If Passport.Passport.Instance.IsLogged = False Then

                '未登录
                If m_only_activate Then

                    ' Not logged in, and the appearance is an Activate one: the titles describe
                    ' missing activation rather than missing login.
                    lblTitle.Text = Lang.GetComm("PassportNotActivated", Lang.SymbolExclamation)
                    lblLimitTitle.Text = Lang.GetComm("PassportNotActivatedLimit", Lang.SymbolColon)
                    lblBenefitsTitle.Text = Lang.GetComm("PassportActivatedBenefit", Lang.SymbolColon)
                Else
                    ' Login wording. The two products below replace the title and benefits title
                    ' with VIP wording.
                    lblTitle.Text = Lang.GetComm("PassportNotLogin", Lang.SymbolExclamation)
                    lblLimitTitle.Text = Lang.GetComm("EvaluateWithLimits1", Lang.SymbolColon)
                    lblBenefitsTitle.Text = Lang.GetComm("PassportLoginBenefit", Lang.SymbolColon)

                    Select Case CommInfo.AppInfo.AppID
                        Case CommProduct.enumProductID.VideoConverterStudio,
                             CommProduct.enumProductID.HeicConverter

                            lblTitle.Text = Lang.GetComm("VIPNotSignedIn", Lang.SymbolExclamation)
                            lblBenefitsTitle.Text = Lang.GetComm("VIPEnjoyBenefitsPurchase", Lang.SymbolColon)
                    End Select
                End If

                ' Default not-logged-in set: Login is the accept button, Activate and Evaluate are
                ' grey, and Order is green. The m_appearance cases below rename, restyle or hide
                ' these.
                SetButtonAppearance(btnLogin, Lang.GetComm("LoginRegister"), enumButtonStyle.Login)
                ' This uses the Evaluate style, so it comes before btnEvaluate, which then keeps
                ' CancelButton.
                SetButtonAppearance(btnActivate, Lang.GetComm("Activate"), enumButtonStyle.Evaluate)
                SetButtonAppearance(btnEvaluate, Lang.GetComm("Evaluate"), enumButtonStyle.Evaluate)
                SetButtonAppearance(btnOrder, Lang.GetComm("OrderNow"), enumButtonStyle.Order)
                btnEvaluate.Visible = True

                If Not CommInfo.AppInfo.AppType.StartsWith("ads-") Then
                    btnActivate.Visible = True
                End If

                If CommInfo.AppInfo.PackageType = enumPackageType.PromotionPackage OrElse CommInfo.AppInfo.PackageType = enumPackageType.AffiliatePackage Then

                    btnActivate.Visible = False
                End If

                'avoid evaluate with limits that leads to bad user experience
                btnActivate.Visible = False

                ' Login____Evaluate_Order keeps the defaults. In the other cases a new caption
                ' also changes behaviour. For example, Login____Activate_Order captions
                ' btnEvaluate "Activate", so clicking it opens activation.
                Select Case m_appearance
                    Case enumPassportTrialWindowAppearance.Login____Evaluate_Order
                    Case enumPassportTrialWindowAppearance.Login____Activate_Order
                        SetButtonAppearance(btnEvaluate, Lang.GetComm("Activate"), enumButtonStyle.Activate)
                        ' Escape does not open the activation.
                        CancelButton = Nothing
                    Case enumPassportTrialWindowAppearance.Login____Order
                        btnEvaluate.Visible = False
                    Case enumPassportTrialWindowAppearance.Activate____Evaluate_Order
                        SetButtonAppearance(btnLogin, Lang.GetComm("Activate"), enumButtonStyle.Login)
                        SetButtonAppearance(btnEvaluate, Lang.GetComm("Evaluate"), enumButtonStyle.Evaluate)
                    Case enumPassportTrialWindowAppearance.Activate____Order
                        btnEvaluate.Visible = False
                        SetButtonAppearance(btnLogin, Lang.GetComm("Activate"), enumButtonStyle.Login)
                    Case enumPassportTrialWindowAppearance.Evaluate____Order
                        btnEvaluate.Visible = False
                        ' btnLogin becomes a grey Evaluate button and the CancelButton. Its
                        ' caption matches neither login nor activate, so a click only closes the
                        ' dialog.
                        SetButtonAppearance(btnLogin, Lang.GetComm("Evaluate"), enumButtonStyle.Evaluate)
                    Case enumPassportTrialWindowAppearance.Login____Evaluate
                        btnEvaluate.Visible = False
                        ' btnOrder now reads "Evaluate", so clicking it closes the dialog instead
                        ' of opening the order page.
                        SetButtonAppearance(btnOrder, Lang.GetComm("Evaluate"), enumButtonStyle.Evaluate)
                End Select
            Else

                '已登录
                If CommInfo.AppInfo.AppID = CommProduct.enumProductID.PhoneManager OrElse CommInfo.AppInfo.AppID = CommProduct.enumProductID.DormemexManager Then
                    ' Order appearance later hides btnLogin, and btnEvaluate is also hidden on the
                    ' logged-in path, leaving btnOrder alone.
                    m_appearance = enumPassportTrialWindowAppearance.Order
                End If

                If m_only_activate Then
                    ' Logged in, so the issue is the licence. The wording depends on whether
                    ' activation or a purchase is expected.
                    lblTitle.Text = Lang.GetComm("PassportLicenseExpired", Lang.SymbolExclamation)
                    lblBenefitsTitle.Text = Lang.GetComm("PassportActivatedBenefit", Lang.SymbolColon)
                Else
                    lblTitle.Text = Lang.GetComm("LicenseExpired", Lang.SymbolExclamation)
                    lblBenefitsTitle.Text = Lang.GetComm("PassportVIPBenefits", Lang.SymbolColon)

                    Select Case CommInfo.AppInfo.AppID
                        Case CommProduct.enumProductID.VideoConverterStudio,
                             CommProduct.enumProductID.HeicConverter

                            lblBenefitsTitle.Text = Lang.GetComm("VIPEnjoyBenefitsPurchase", Lang.SymbolColon)
                    End Select
                End If
                lblLimitTitle.Text = Lang.GetComm("EvaluateWithLimits2", Lang.SymbolColon)

                ' IsNoTrial and IsTrial both true is treated as never purchased and gets an order
                ' caption; every other logged-in state gets Renew.
                If Passport.Passport.Instance.IsNoTrial AndAlso Passport.Passport.Instance.IsTrial Then
                    lblTitle.Text = Lang.GetComm("PassportNotPurchase", Lang.SymbolExclamation)

                    SetButtonAppearance(btnOrder, Lang.GetComm("OrderNow"), enumButtonStyle.Order)
                    Select Case CommInfo.AppInfo.AppID
                        Case CommProduct.enumProductID.VideoConverterStudio,
                             CommProduct.enumProductID.HeicConverter

                            SetButtonAppearance(btnOrder, Lang.GetComm("VIPGetVIP"), enumButtonStyle.Order)

                    End Select
                    Select Case CommInfo.AppInfo.AppID
                        Case CommProduct.enumProductID.VideoConverterStudio,
                             CommProduct.enumProductID.HeicConverter

                            lblTitle.Text = Lang.GetComm("VIPNotPurchase", Lang.SymbolExclamation)

                    End Select

                Else
                    SetButtonAppearance(btnOrder, Lang.GetComm("Renew"), enumButtonStyle.Order)

                    Select Case CommInfo.AppInfo.AppID
                        Case CommProduct.enumProductID.VideoConverterStudio,
                             CommProduct.enumProductID.HeicConverter

                            lblTitle.Text = Lang.GetComm("VIPHasExpired", Lang.SymbolExclamation)
                            lblBenefitsTitle.Text = Lang.GetComm("VIPEnjoyBenefitsRenew", Lang.SymbolColon)

                    End Select
                End If
                ' Logged in, only Activate____Evaluate_Order keeps three buttons. Every other
                ' appearance hides btnEvaluate and turns btnLogin into a grey Evaluate button that
                ' just closes the dialog.
                If m_appearance = enumPassportTrialWindowAppearance.Activate____Evaluate_Order Then
                    SetButtonAppearance(btnLogin, Lang.GetComm("Activate"), enumButtonStyle.Login)
                    SetButtonAppearance(btnEvaluate, Lang.GetComm("Evaluate"), enumButtonStyle.Evaluate)
                Else
                    btnEvaluate.Visible = False
                    SetButtonAppearance(btnLogin, Lang.GetComm("Evaluate"), enumButtonStyle.Evaluate)
                End If
                If m_appearance = enumPassportTrialWindowAppearance.Order Then
                    btnLogin.Visible = False
                End If
            End If


            ' Items are created from the last entry to the first. The panel is sized to the total
            ' item height and the widest item. For example, items of height 30 and widths 200, 260
            ' and 180 give a 260×90 panel.
            If m_limits IsNot Nothing Then
                Dim picHeight As Integer = 0

                Dim maxWidth As Integer = 0

                For i As Integer = m_limits.Count - 1 To 0 Step -1
                    Dim item As New XLimitBenefitItem(Fonts.Font16)
                    item.IsLimite = True
                    item.Title = m_limits(i)
                    If item.Width > maxWidth Then
                        maxWidth = item.Width
                    End If
                    panelLimits.Controls.Add(item)
                    picHeight += item.Height
                Next
                panelLimits.Height = picHeight
                panelLimits.Width = maxWidth
            Else
                ' A hidden 1×1 panel lets the stacking below collapse to almost no space.
                panelLimits.Visible = False
                panelLimits.Height = 1
                panelLimits.Width = 1
            End If

            If m_benefits IsNot Nothing Then

                Dim picHeight As Integer = 0

                Dim maxWidth As Integer = 0

                For i As Integer = m_benefits.Count - 1 To 0 Step -1
                    Dim item As New XLimitBenefitItem(Fonts.Font16)
                    item.IsLimite = False
                    item.Title = m_benefits(i)
                    If item.Width > maxWidth Then
                        maxWidth = item.Width
                    End If
                    panelBenefits.Controls.Add(item)
                    picHeight += item.Height
                Next
                panelBenefits.Height = picHeight
                panelBenefits.Width = maxWidth
            End If

            ' The logo sits contentPadding from the left and 60 from the top. When not scaled, the
            ' frame height (Height minus client height) is first subtracted from 60; for example,
            ' a 39 px difference gives y 21.
            If DpiHelper.Scaled Then
                m_app_logo_rect = New Rectangle(DpiHelper.GetScaledPoint(New Point(contentPadding, 60)), DpiHelper.GetScaledSize(m_app_logo_size))
            Else
                Dim c_height = Height - ClientRectangle.Height
                m_app_logo_rect = New Rectangle(DpiHelper.GetScaledPoint(New Point(contentPadding, 60 - c_height)), DpiHelper.GetScaledSize(m_app_logo_size))
            End If

            ' The limit and benefit blocks share the left margin used by the logo.
            For Each c In {lblLimitTitle, panelLimits, lblBenefitsTitle, panelBenefits}
                c.left = DpiHelper.GetScaledValue(contentPadding, DpiHelper.ScaleXY.X)
            Next

            ' Despite its name, maxBottom collects the largest Right edge. The window width is
            ' that edge plus a right margin of contentPadding plus the frame width.
            Dim maxBottom As Integer = 0
            For Each c In {lblTitle, lblLimitTitle, panelLimits, lblBenefitsTitle, panelBenefits}
                maxBottom = Math.Max(c.Right, maxBottom)
            Next


            Width = maxBottom + DpiHelper.GetScaledValue(contentPadding, DpiHelper.ScaleXY.X) + DpiHelper.GetScaledValue(Size.Width - ClientRectangle.Size.Width, DpiHelper.ScaleXY.X)

            ' The title starts 20 px right of the logo and is centred on it. The / yields a Double
            ' that rounds to even on assignment. With an unscaled logo at top 60, height 96 and a
            ' title 41 high, (96 − 41) / 2 = 27.5 rounds to 28, giving top 88.
            lblTitle.left = m_app_logo_rect.Right + DpiHelper.GetScaledValue(20, DpiHelper.ScaleXY.X)
            lblTitle.Top = m_app_logo_rect.Top + (m_app_logo_rect.Height - lblTitle.Height) / 2

            ' The gaps are 30, 20, 60 and 20. OnPaint draws its separator 30 below panelLimits, in
            ' the middle of the 60 px gap.
            lblLimitTitle.Top = m_app_logo_rect.Bottom + DpiHelper.GetScaledValue(30, DpiHelper.ScaleXY.Y)
            panelLimits.Top = lblLimitTitle.Bottom + DpiHelper.GetScaledValue(20, DpiHelper.ScaleXY.Y)


            lblBenefitsTitle.Top = panelLimits.Bottom + DpiHelper.GetScaledValue(60, DpiHelper.ScaleXY.Y)
            panelBenefits.Top = lblBenefitsTitle.Bottom + DpiHelper.GetScaledValue(20, DpiHelper.ScaleXY.Y)

            ' This left offset is reused as btnOrder's right margin.
            btnLogin.Left = DpiHelper.GetScaledValue(40, DpiHelper.ScaleXY.X)

            ' All buttons share one row 50 below the benefits. Autosize with a scaled minimum of
            ' 140×35 makes the widths read below follow the captions.
            For Each c In buttons
                c.AutoSizeMode = AutoSizeMode.GrowAndShrink
                c.MinimumSize = DpiHelper.GetScaledSize(New Size(140, 35))
                c.Top = panelBenefits.Bottom + DpiHelper.GetScaledValue(50, DpiHelper.ScaleXY.Y)
            Next

            ' Order and Evaluate get the wider of their two widths and are right-aligned. With
            ' client width 700, left 40 and width 140, btnOrder.left = 520 and btnEvaluate.left =
            ' 370.
            btnOrder.Width = Math.Max(btnOrder.Width, btnEvaluate.Width)
            btnEvaluate.Width = btnOrder.Width

            btnOrder.left = ClientRectangle.Width - btnOrder.Width - btnLogin.Left
            btnEvaluate.left = btnOrder.left - btnEvaluate.Width - DpiHelper.GetScaledValue(10, DpiHelper.ScaleXY.X)

            btnActivate.left = btnLogin.right + DpiHelper.GetScaledValue(10, DpiHelper.ScaleXY.X)

            ' In these two appearances btnEvaluate serves as a second left-hand button, so it
            ' moves beside btnLogin.
            Select Case m_appearance
                Case enumPassportTrialWindowAppearance.Login____Evaluate_Order
                Case enumPassportTrialWindowAppearance.Login____Activate_Order
                    btnEvaluate.left = btnLogin.right + DpiHelper.GetScaledValue(10, DpiHelper.ScaleXY.X)
                Case enumPassportTrialWindowAppearance.Login____Order
                Case enumPassportTrialWindowAppearance.Activate____Evaluate_Order
                    btnEvaluate.left = btnLogin.right + DpiHelper.GetScaledValue(10, DpiHelper.ScaleXY.X)
                Case enumPassportTrialWindowAppearance.Activate____Order
                Case enumPassportTrialWindowAppearance.Evaluate____Order
                Case enumPassportTrialWindowAppearance.Login____Evaluate
                Case enumPassportTrialWindowAppearance.Login____Activate__Evaluate_Order
            End Select
            ' The bottom margin is 10 when DPI-scaled, 30 for Chinese when unscaled, and 20
            ' otherwise. Height is the button row's bottom plus frame height plus margin, capped
            ' to the primary screen's working-area height.
            Dim m As Integer = 20
            If DpiHelper.Scaled Then
                m = 10
            Else
                If Lang.IsCurrentLanguageChinese Then
                    m = 30
                End If
            End If
            Height = btnLogin.Bottom + DpiHelper.GetScaledValue(Size.Height - ClientRectangle.Size.Height + DpiHelper.GetScaledValue(m, DpiHelper.ScaleXY.Y), DpiHelper.ScaleXY.Y)


            If Height > My.Computer.Screen.WorkingArea.Height Then
                Height = My.Computer.Screen.WorkingArea.Height
            End If

            ' OnShown later moves focus to btnLogin.
            btnOrder.Focus()
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Runs after the constructor, so btnLogin ends up with focus, not btnOrder.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)

        btnLogin.Focus()
    End Sub

    ''' <summary>
    ''' A light separator, 1 px scaled, runs from x 20 to btnOrder's right edge, level with the
    ''' middle of the gap above lblBenefitsTitle.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Try
            Using lblPen As New Pen(Color.FromArgb(229, 234, 237), DpiHelper.GetScaledValue(1, DpiHelper.ScaleXY.Y))

                Dim p1 = New Point(DpiHelper.GetScaledValue(20, DpiHelper.ScaleXY.X), panelLimits.Bottom + DpiHelper.GetScaledValue(30, DpiHelper.ScaleXY.Y))
                Dim p2 = New Point(btnOrder.Right, p1.Y)
                e.Graphics.DrawLine(lblPen, p1, p2)
            End Using
        Catch ex As Exception

        End Try


        Try
            Dim userBitmap As Bitmap = Nothing

            ' The logo is the app icon at logo size, or the Unlimited logo when launched by
            ' Unlimited. It is rebuilt on each paint and disposed after drawing. If anything
            ' fails, the PassportCry image is drawn instead.
            If Not LaunchedByUnlimited Then
                Using tIcon = New Icon(CommInfo.WindowInfo.Icon, m_app_logo_rect.Width, m_app_logo_rect.Height)
                    userBitmap = tIcon.ToBitmap
                End Using

            Else
                userBitmap = New Bitmap(ResMgr.Table.UnlimitedLogo, m_app_logo_rect.Width, m_app_logo_rect.Height)
            End If

            e.Graphics.DrawImage(userBitmap, m_app_logo_rect)
            userBitmap.Dispose()

        Catch ex As Exception
            e.Graphics.DrawImage(ResMgr.Table.PassportCry, m_app_logo_rect)
        End Try
    End Sub

    ''' <summary>
    ''' The caption is compared with localized strings. OrderNow and Renew keep the dialog open and
    ''' open a URL chosen by login state. A logged-in user who sees "OrderNow" still gets
    ''' UrlInfo.Renew.
    ''' </summary>
    Private Sub HandleButtonClick(sender As Button, e As EventArgs)

        If sender.Text = Lang.GetComm("OrderNow") OrElse sender.Text = Lang.GetComm("Renew") Then

            If Passport.Passport.Instance.IsLogged = False Then
                Utils.OpenFile(CommInfo.UrlInfo.Order)
            Else
                Utils.OpenFile(CommInfo.UrlInfo.Renew)
            End If
        Else
            ' With ShowDialog, Close takes effect only after this handler returns, so the account
            ' or activation window opens while the form still exists. Opacity 0 hides it at once.
            ' Any other caption, such as Evaluate, only closes the dialog.
            Opacity = 0
            Me.Close()

            If sender.Text = Lang.GetComm("LoginRegister") Then
                If Passport.Passport.Instance.IsLogged = False Then
                    ' A user who is not logged in gets the account window opened on its default
                    ' page.
                    Passport.Passport.Instance.DisplayPassportAccount(enumPassportAccountInitWebPage.enumDefault)
                Else
                    Passport.Passport.Instance.DisplayPassportAccount()
                End If
            ElseIf sender.Text = Lang.GetComm("Activate") Then
                Passport.Passport.Instance.DisplayPassportActivate()
            End If
        End If
    End Sub
End Class
End Namespace
