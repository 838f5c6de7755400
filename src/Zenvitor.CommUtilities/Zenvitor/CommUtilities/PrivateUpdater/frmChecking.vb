' Shows a single modal "checking for updates" window with a cancel button, and reports through the
' shared Canceled flag whether the user gave up. ShowWindow creates the form on demand, blocks in
' ShowDialog and then disposes the form. CloseWindow, called from other code or from the cancel
' button, closes the form and clears the shared instance. m_ClosingFromCode tells the closing
' handler whether a close came through CloseWindow, so that only closes made another way, such as
' the title-bar button, set Canceled.
Namespace Zenvitor.CommUtilities.PrivateUpdater
Friend Class frmChecking
    Private Shared m_Window As frmChecking = Nothing
    Private m_ClosingFromCode As Boolean = False
    Public Shared Property Canceled() As Boolean

    Public Shared Sub ShowWindow()
        Try
            If m_Window Is Nothing Then
                m_Window = New frmChecking()
                If Updater.OwnerWindow IsNot Nothing Then
                    m_Window.Owner = Updater.OwnerWindow
                    m_Window.TopMost = Updater.OwnerWindow.TopMost
                End If
                If Updater.Icon IsNot Nothing Then
                    m_Window.Icon = Updater.Icon
                End If
            End If
            ' Reset on every show so that a cancel from an earlier session does not carry over.
            Canceled = False
            Dim window As frmChecking = m_Window
            window.ShowDialog()
            ' CloseWindow may already have cleared the shared field, so it is cleared here only if
            ' it still points to this form.
            If m_Window Is window Then m_Window = Nothing
            window.Dispose()
        Catch ex As Exception

        End Try

    End Sub
    Public Shared Sub CloseWindow()
        Try
            If m_Window IsNot Nothing Then
                ' Moves the form far above the visible screen area before it closes.
                m_Window.Top = (Short.MinValue)
                m_Window.m_ClosingFromCode = True
                m_Window.Close()
            End If
        Catch ex As Exception

        End Try
        ' Cleared even when Close threw, so the next ShowWindow builds a new form.
        m_Window = Nothing
    End Sub
    Private Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Application.EnableVisualStyles()
    End Sub
    Private Sub frmChecking_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = PrivateLang.GetLang("software_update")
        Me.Font = System.Drawing.SystemFonts.CaptionFont
        lblChecking.Text = PrivateLang.GetLang("checking_update") & "..."
        buttonCancel.Text = PrivateLang.GetLang("button_cancel")

        buttonCancel.Left = progressbarChecking.Right - buttonCancel.Width
        buttonCancel.Left = Me.ClientSize.Width - buttonCancel.Width - 20
        buttonCancel.Top = Me.ClientSize.Height - buttonCancel.Height - 10

        Me.StartPosition = FormStartPosition.CenterParent
        If Me.Owner IsNot Nothing Then
            ' Centres the form on its owner: an owner at Left 100 and width 800, with a form width
            ' of 400, gives Left = 100 + 200 = 300.
            Me.Left = Me.Owner.Left + (Me.Owner.Width - Me.Width) / 2
            Me.Top = Me.Owner.Top + (Me.Owner.Height - Me.Height) / 2
        Else
            m_Window.StartPosition = FormStartPosition.Manual
            ' Without an owner, the form is centred in the screen's working area instead.
            Me.Left = (My.Computer.Screen.WorkingArea.Width - Me.Width) / 2
            Me.Top = (My.Computer.Screen.WorkingArea.Height - Me.Height) / 2
        End If
    End Sub
    Private Sub buttonCancel_Click(sender As Object, e As EventArgs) Handles buttonCancel.Click
        Canceled = True
        CloseWindow()
    End Sub

    Private Sub frmChecking_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not m_ClosingFromCode Then
            Canceled = True
        End If
    End Sub

    Private Sub frmChecking_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Me.BringToFront()
    End Sub
End Class
End Namespace
